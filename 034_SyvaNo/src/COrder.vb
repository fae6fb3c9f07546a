' Holds one order's instrument, state, prices, quantities and legs, and turns it to and from a
' binary stream. Clone and CopyProperties make a copy whose option contract and legs are cloned
' while the replaced order stays shared, and CompareTo ranks orders by order number, account and
' symbol. ToBinary and FromBinary must handle the same fields in the same order and width, so a
' field added to one has to be added at the same place in the other. The leg count comes before
' the legs, and the option contract is written and read only when SymbolType is option.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor

''' <summary>
''' One order of the brokerage model: what the broker clients build, the collections keep and the
''' order, confirmation and notification tables store through ToBinary and FromBinary.
''' </summary>
Public Class COrder
    Inherits MarshalByRefObject
    Implements IOrder

    ''' <summary>
    ''' Each string property starts as an empty string rather than Nothing, so a new order already
    ''' has a value for every string ToBinary writes and CompareTo reads.
    ''' </summary>
    Public Property AccountName As String = "" Implements IOrder.AccountName
    Public Property Symbol As String = "" Implements IOrder.Symbol
    Public Property Country As String = "" Implements IOrder.Country
    Public Property Exchange As String = "" Implements IOrder.Exchange
    Public Property SymbolType As enuSymbolType Implements IOrder.SymbolType
    Public Property UnderlyerSymbol As String = "" Implements IOrder.UnderlyerSymbol
    Public Property UnderlyerCountry As String = "" Implements IOrder.UnderlyerCountry
    Public Property UnderlyerExchange As String = "" Implements IOrder.UnderlyerExchange
    Public Property UnderlyerSymbolType As enuSymbolType Implements IOrder.UnderlyerSymbolType
    ''' <summary>
    ''' OptionContract has no default and is Nothing on a new order, yet ToBinary writes it whenever
    ''' SymbolType is option, so an option order needs a contract before it is written.
    ''' </summary>
    Public Property OptionContract As IOption Implements IOrder.OptionContract
    Public Property Periodicity As enuPeriodicity Implements IOrder.Periodicity
    ''' <summary>
    ''' Compression is a Short and is written without a cast, giving the two bytes that FromBinary's
    ''' ReadInt16 expects.
    ''' </summary>
    Public Property Compression As Short Implements IOrder.Compression
    Public Property PriceFactor As Double Implements IOrder.PriceFactor
    Public Property Margin As Double Implements IOrder.Margin

    Public Property Acknowledged As Boolean Implements IOrder.Acknowledged
    Public Property Submitted As Boolean Implements IOrder.Submitted
    Public Property BarSubmittedDate As Date Implements IOrder.BarSubmittedDate
    Public Property BarExecutedDate As Date Implements IOrder.BarExecutedDate
    Public Property OrderClass As IOrder.enuOrderClass Implements IOrder.OrderClass
    Public Property OrderAction As IOrder.enuOrderAction Implements IOrder.OrderAction
    Public Property ExecutionDate As Date Implements IOrder.ExecutionDate
    Public Property ExecutionPrice As Double Implements IOrder.ExecutionPrice
    Public Property OrderEvent As IOrder.enuOrderEvent Implements IOrder.OrderEvent
    Public Property OrderDate As Date Implements IOrder.OrderDate
    Public Property OrderBeingReplaced As IOrder Implements IOrder.OrderBeingReplaced
    Public Property OrderNumber As String = "" Implements IOrder.OrderNumber
    Public Property OrderType As IOrder.enuOrderType Implements IOrder.OrderType
    Public Property LastPrice As Double Implements IOrder.LastPrice
    Public Property Commission As Double Implements IOrder.Commission
    Public Property TrailOffset As Double Implements IOrder.TrailOffset
    Public Property Quantity As Single Implements IOrder.Quantity
    Public Property QuantityFilledLast As Single Implements IOrder.QuantityFilledLast
    Public Property QuantityFilled As Single Implements IOrder.QuantityFilled
    Public Property QuantityRemaining As Single Implements IOrder.QuantityRemaining
    Public Property QuantityInPosition As Single Implements IOrder.QuantityInPosition
    Public Property Replaceable As Boolean Implements IOrder.Replaceable

    Public Property Route As String = "" Implements IOrder.Route
    Public Property LimitPrice As Double Implements IOrder.LimitPrice
    Public Property StopPrice As Double Implements IOrder.StopPrice
    Public Property StopLossType As Boolean Implements IOrder.StopLossType
    Public Property TimeInForce As IOrder.enuTimeInForce Implements IOrder.TimeInForce
    Public Property TimeLimit As Integer Implements IOrder.TimeLimit
    Public Property OrderAtTime As Date Implements IOrder.OrderAtTime
    Public Property Token As String = "" Implements IOrder.Token
    Public Property Message As String = "" Implements IOrder.Message

    Public Property MultiLeg As Boolean Implements IOrder.MultiLeg
    ''' <summary>
    ''' NumMultiLegs is stored apart from MultiLegs.Count, and both go into the stream; FromBinary
    ''' builds legs from the written Count, not from NumMultiLegs, so the two values may differ.
    ''' </summary>
    Public Property NumMultiLegs As Integer Implements IOrder.NumMultiLegs
    ''' <summary>
    ''' MultiLegs starts as an empty list, so ToBinary writes a count of 0 for a new order;
    ''' CopyProperties and FromBinary swap in a new list object instead of clearing this one.
    ''' </summary>
    Public Property MultiLegs As List(Of IMultiLeg) = New List(Of IMultiLeg) Implements IOrder.MultiLegs
    Public Property MultiLegDescription As String = "" Implements IOrder.MultiLegDescription

    ''' <summary>
    ''' Orders sort by order number, then account and symbol; Nothing and other objects sort as -1.
    ''' </summary>
    Public Function CompareTo(ByVal oObject As Object) As Integer Implements IComparable.CompareTo
        ' Nothing or any object that is not an IOrder gives -1, so this order sorts before it.
        If oObject Is Nothing OrElse Not TypeOf oObject Is IOrder Then Return -1

        Dim oOrder As IOrder = DirectCast(oObject, IOrder)
        ' Ordinal comparison goes by character code and is case-sensitive, so "B10" sorts before
        ' "B9" because '1' is less than '9', and "Z" sorts before "a".
        Dim nResult As Integer = String.Compare(OrderNumber, oOrder.OrderNumber, StringComparison.Ordinal)
        ' Account and symbol are compared only on a tie; two orders numbered "100" in accounts "A"
        ' and "B" compare as negative for the one in "A".
        If nResult = 0 Then nResult = String.Compare(AccountName, oOrder.AccountName, StringComparison.Ordinal)
        If nResult = 0 Then nResult = String.Compare(Symbol, oOrder.Symbol, StringComparison.Ordinal)
        Return nResult
    End Function

    Public Function Clone() As IOrder Implements IOrder.Clone
        ' A fresh COrder with default values, whose properties are all then overwritten from this
        ' order.
        Dim oOrder As IOrder = New COrder
        oOrder.CopyProperties(Me)
        Return oOrder
    End Function

    ''' <summary>
    ''' The option contract and the legs are copied, the order being replaced is shared.
    ''' </summary>
    Public Sub CopyProperties(ByVal oOrderSource As IOrder) Implements IOrder.CopyProperties
        With oOrderSource
            AccountName = .AccountName
            Symbol = .Symbol
            Country = .Country
            Exchange = .Exchange
            SymbolType = .SymbolType
            UnderlyerSymbol = .UnderlyerSymbol
            UnderlyerCountry = .UnderlyerCountry
            UnderlyerExchange = .UnderlyerExchange
            UnderlyerSymbolType = .UnderlyerSymbolType
            ' The contract is cloned so that changing the copy's contract leaves the source's
            ' contract alone; a missing contract stays Nothing.
            OptionContract = If(.OptionContract Is Nothing, Nothing, .OptionContract.Clone)
            Periodicity = .Periodicity
            Compression = .Compression
            PriceFactor = .PriceFactor
            Margin = .Margin
            Acknowledged = .Acknowledged
            Submitted = .Submitted
            BarSubmittedDate = .BarSubmittedDate
            BarExecutedDate = .BarExecutedDate
            OrderClass = .OrderClass
            OrderAction = .OrderAction
            ExecutionDate = .ExecutionDate
            ExecutionPrice = .ExecutionPrice
            OrderEvent = .OrderEvent
            OrderDate = .OrderDate
            ' Only the reference is copied, so both orders point at the same replaced order.
            OrderBeingReplaced = .OrderBeingReplaced
            OrderNumber = .OrderNumber
            OrderType = .OrderType
            LastPrice = .LastPrice
            Commission = .Commission
            TrailOffset = .TrailOffset
            Quantity = .Quantity
            QuantityFilledLast = .QuantityFilledLast
            QuantityFilled = .QuantityFilled
            QuantityRemaining = .QuantityRemaining
            QuantityInPosition = .QuantityInPosition
            Replaceable = .Replaceable
            Route = .Route
            LimitPrice = .LimitPrice
            StopPrice = .StopPrice
            StopLossType = .StopLossType
            TimeInForce = .TimeInForce
            TimeLimit = .TimeLimit
            OrderAtTime = .OrderAtTime
            Token = .Token
            Message = .Message
            MultiLeg = .MultiLeg
            NumMultiLegs = .NumMultiLegs
            MultiLegDescription = .MultiLegDescription
            ' A new list is made every time, so the copy owns its own list, and a source with no
            ' list yields an empty one rather than Nothing.
            MultiLegs = New List(Of IMultiLeg)
            If .MultiLegs IsNot Nothing Then
                For Each oLeg As IMultiLeg In .MultiLegs
                    ' Each leg is cloned so that editing a leg on the copy does not change the
                    ' source's leg.
                    MultiLegs.Add(oLeg.Clone)
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' Enumerations go as Int16, dates as OLE Automation doubles, strings through CBinaryUtils; the
    ''' legs follow their count, and an option order ends with its contract.
    ''' </summary>
    Public Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements IOrder.ToBinary
        ' The write order here is the record layout; FromBinary reads the same fields in the same
        ' sequence.
        CBinaryUtils.StringToBinary(AccountName, oWriter)
        CBinaryUtils.StringToBinary(Symbol, oWriter)
        CBinaryUtils.StringToBinary(Country, oWriter)
        CBinaryUtils.StringToBinary(Exchange, oWriter)
        ' CShort narrows the enumeration to two bytes, and a value outside the Short range raises
        ' an OverflowException instead of being written.
        oWriter.Write(CShort(SymbolType))
        CBinaryUtils.StringToBinary(UnderlyerSymbol, oWriter)
        CBinaryUtils.StringToBinary(UnderlyerCountry, oWriter)
        CBinaryUtils.StringToBinary(UnderlyerExchange, oWriter)
        oWriter.Write(CShort(UnderlyerSymbolType))
        oWriter.Write(CShort(Periodicity))
        oWriter.Write(Compression)

        CBinaryUtils.StringToBinary(OrderNumber, oWriter)
        CBinaryUtils.StringToBinary(Token, oWriter)
        CBinaryUtils.StringToBinary(Message, oWriter)
        CBinaryUtils.StringToBinary(Route, oWriter)

        oWriter.Write(CShort(OrderClass))
        oWriter.Write(CShort(OrderAction))
        oWriter.Write(CShort(OrderType))
        oWriter.Write(CShort(OrderEvent))
        oWriter.Write(CShort(TimeInForce))
        ' TimeLimit takes four bytes, unlike the two-byte enumerations before it.
        oWriter.Write(TimeLimit)

        oWriter.Write(Acknowledged)
        ' Dates go as OLE Automation day counts, e.g. 1.5 is noon on the day after the base date;
        ' an unset Date is written as 0 and comes back as the base date itself rather than as
        ' Date.MinValue.
        oWriter.Write(BarExecutedDate.ToOADate)
        oWriter.Write(BarSubmittedDate.ToOADate)
        oWriter.Write(OrderDate.ToOADate)
        oWriter.Write(ExecutionDate.ToOADate)
        oWriter.Write(OrderAtTime.ToOADate)

        oWriter.Write(ExecutionPrice)
        oWriter.Write(PriceFactor)
        oWriter.Write(Margin)
        oWriter.Write(LastPrice)
        oWriter.Write(LimitPrice)
        oWriter.Write(StopPrice)
        oWriter.Write(TrailOffset)

        ' Each quantity is a four-byte Single; Filled comes before FilledLast here, unlike the
        ' property order, and FromBinary follows this write order.
        oWriter.Write(Quantity)
        oWriter.Write(QuantityFilled)
        oWriter.Write(QuantityFilledLast)
        oWriter.Write(QuantityRemaining)
        oWriter.Write(QuantityInPosition)

        oWriter.Write(Commission)
        oWriter.Write(Submitted)
        oWriter.Write(Replaceable)
        oWriter.Write(StopLossType)

        oWriter.Write(MultiLeg)
        oWriter.Write(NumMultiLegs)
        CBinaryUtils.StringToBinary(MultiLegDescription, oWriter)
        ' The actual leg count is written so the reader knows how many leg records follow.
        oWriter.Write(MultiLegs.Count)
        For Each oLeg As IMultiLeg In MultiLegs
            oLeg.ToBinary(oWriter)
        Next

        ' Only enuSymbolTypeOption carries a contract, so no contract bytes are written for any
        ' other symbol type.
        If SymbolType = enuSymbolType.enuSymbolTypeOption Then
            OptionContract.ToBinary(oWriter)
        End If
    End Sub

    ''' <summary>
    ''' The reader has to sit at the start of a record written by ToBinary. OrderBeingReplaced is
    ''' not in the stream and keeps its current value, and OptionContract keeps its current value
    ''' unless the record is an option.
    ''' </summary>
    Public Sub FromBinary(ByVal oReader As System.IO.BinaryReader) Implements IOrder.FromBinary
        AccountName = CBinaryUtils.StringFromBinary(oReader)
        Symbol = CBinaryUtils.StringFromBinary(oReader)
        Country = CBinaryUtils.StringFromBinary(oReader)
        Exchange = CBinaryUtils.StringFromBinary(oReader)
        SymbolType = CType(oReader.ReadInt16, enuSymbolType)
        UnderlyerSymbol = CBinaryUtils.StringFromBinary(oReader)
        UnderlyerCountry = CBinaryUtils.StringFromBinary(oReader)
        UnderlyerExchange = CBinaryUtils.StringFromBinary(oReader)
        UnderlyerSymbolType = CType(oReader.ReadInt16, enuSymbolType)
        Periodicity = CType(oReader.ReadInt16, enuPeriodicity)
        Compression = oReader.ReadInt16

        OrderNumber = CBinaryUtils.StringFromBinary(oReader)
        Token = CBinaryUtils.StringFromBinary(oReader)
        Message = CBinaryUtils.StringFromBinary(oReader)
        Route = CBinaryUtils.StringFromBinary(oReader)

        OrderClass = CType(oReader.ReadInt16, IOrder.enuOrderClass)
        OrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
        OrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
        OrderEvent = CType(oReader.ReadInt16, IOrder.enuOrderEvent)
        TimeInForce = CType(oReader.ReadInt16, IOrder.enuTimeInForce)
        TimeLimit = oReader.ReadInt32

        Acknowledged = oReader.ReadBoolean
        ' FromOADate reverses ToOADate and throws an ArgumentException for a value outside the OLE
        ' Automation date range.
        BarExecutedDate = Date.FromOADate(oReader.ReadDouble)
        BarSubmittedDate = Date.FromOADate(oReader.ReadDouble)
        OrderDate = Date.FromOADate(oReader.ReadDouble)
        ExecutionDate = Date.FromOADate(oReader.ReadDouble)
        OrderAtTime = Date.FromOADate(oReader.ReadDouble)

        ExecutionPrice = oReader.ReadDouble
        PriceFactor = oReader.ReadDouble
        Margin = oReader.ReadDouble
        LastPrice = oReader.ReadDouble
        LimitPrice = oReader.ReadDouble
        StopPrice = oReader.ReadDouble
        TrailOffset = oReader.ReadDouble

        Quantity = oReader.ReadSingle
        QuantityFilled = oReader.ReadSingle
        QuantityFilledLast = oReader.ReadSingle
        QuantityRemaining = oReader.ReadSingle
        QuantityInPosition = oReader.ReadSingle

        Commission = oReader.ReadDouble
        Submitted = oReader.ReadBoolean
        Replaceable = oReader.ReadBoolean
        StopLossType = oReader.ReadBoolean

        MultiLeg = oReader.ReadBoolean
        NumMultiLegs = oReader.ReadInt32
        MultiLegDescription = CBinaryUtils.StringFromBinary(oReader)
        MultiLegs = New List(Of IMultiLeg)
        ' The bound is read once when the loop starts: a count of 2 builds two legs, and 0 or a
        ' negative count builds none.
        For nLeg As Integer = 1 To oReader.ReadInt32
            ' Every leg comes back as a CMultiLeg, whatever type of leg was written.
            Dim oLeg As IMultiLeg = New CMultiLeg
            oLeg.FromBinary(oReader)
            MultiLegs.Add(oLeg)
        Next

        If SymbolType = enuSymbolType.enuSymbolTypeOption Then
            ' A new COption replaces any contract the order already held before its fields are
            ' read.
            OptionContract = New COption
            OptionContract.FromBinary(oReader)
        End If
    End Sub

End Class
