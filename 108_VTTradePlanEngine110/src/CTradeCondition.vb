' Holds one condition of a trade plan step: a list of orders, a virtual stop, or both, chosen by
' ConditionType and VirtualType, along with its progress flags, dates and multi-leg order options.
' ToBinary writes the two type codes first, and they decide which optional blocks (orders, stop)
' follow, so FromBinary must read them before anything else. The stop is kept twice, as a live
' CStopBase and as the StopInfo copy of its name, parameters and options. Only StopInfo is
' written, and reading rebuilds the live stop by name from the supplied collection when it can.
' Clone copies through this binary form, TestStop and TestTickStop compare the live stop's level
' with a close, and the order helpers search, filter and reorder the list.
Imports System.IO
Imports System.Collections.Generic

''' <summary>
''' A condition of a trade plan step: a virtual level (a stop) that must be reached, the orders
''' to send, or both; and the step that follows once it is met.
''' </summary>
Public Class CTradeCondition
    Implements ITradeCondition

    ''' <summary>
    ''' The condition's own orders; Orders hands out this live list, while the OrdersCopy functions
    ''' return new lists holding the same order objects.
    ''' </summary>
    Private mcolOrders As New List(Of ITradePlanOrder)
    ''' <summary>
    ''' Live stop; it may be Nothing after reading while StopInfo still holds the stop's name and
    ''' parameters.
    ''' </summary>
    Private moStop As CStopBase
    ''' <summary>
    ''' Name, parameters and options of the stop; ToBinary writes this copy, not moStop, and
    ''' ConditionSummary and CompareTo read it too.
    ''' </summary>
    Private mtStopInfo As ITradeCondition.TypeStopInfo

    Public Property ConditionType As ITradeCondition.enuConditionType Implements ITradeCondition.ConditionType
    Public Property VirtualType As ITradeCondition.enuVirtualType = ITradeCondition.enuVirtualType.enuNone Implements ITradeCondition.VirtualType
    Public Property ConditionMet As Boolean Implements ITradeCondition.ConditionMet
    Public Property Satisfied As Boolean Implements ITradeCondition.Satisfied
    Public Property DateSatisfied As Date Implements ITradeCondition.DateSatisfied
    Public Property DateModified As Date Implements ITradeCondition.DateModified
    Public Property PriorDateModified As Date Implements ITradeCondition.PriorDateModified
    Public Property Adjusting As Boolean Implements ITradeCondition.Adjusting
    Public Property AdjustedOffset As Double Implements ITradeCondition.AdjustedOffset
    Public Property ModifiedEntry As Double Implements ITradeCondition.ModifiedEntry
    Public Property PriorModifiedEntry As Double Implements ITradeCondition.PriorModifiedEntry
    ''' <summary>The later step to go to once the condition is met; 0 ends the plan (as 084's trade plan block reads it).</summary>
    Public Property NextStep As Integer Implements ITradeCondition.NextStep
    Public Property VBARule As String = "" Implements ITradeCondition.VBARule
    Public Property StopAlwaysActive As Boolean Implements ITradeCondition.StopAlwaysActive
    Public Property SimBasedTesting As Boolean Implements ITradeCondition.SimBasedTesting
    Public Property TestStopDuringTradingSession As Boolean Implements ITradeCondition.TestStopDuringTradingSession
    ''' <summary>
    ''' Saved, PriorDateModified and PriorModifiedEntry are not in the binary layout, so Clone
    ''' copies them by hand; Adjusting and AdjustedOffset are neither written nor copied.
    ''' </summary>
    Public Property Saved As Boolean Implements ITradeCondition.Saved
    Public Property MultiLegOrder As Boolean Implements ITradeCondition.MultiLegOrder
    Public Property MultiLegOrderType As IOrder.enuOrderType = IOrder.enuOrderType.enuMarket Implements ITradeCondition.MultiLegOrderType
    Public Property MultiLegOrderTIF As IOrder.enuTimeInForce = IOrder.enuTimeInForce.enuGTC Implements ITradeCondition.MultiLegOrderTIF
    Public Property MultiLegOrderLevel As Double Implements ITradeCondition.MultiLegOrderLevel
    Public Property MultiLegOrderLevelUnit As IOrder.enuOffsetUnit Implements ITradeCondition.MultiLegOrderLevelUnit
    Public Property MultiLegOffsetDirection As IOrder.enuOffsetDirection Implements ITradeCondition.MultiLegOffsetDirection
    Public Property MultiLegTimeLimit As Integer Implements ITradeCondition.MultiLegTimeLimit

    Public Property [Stop] As CStopBase Implements ITradeCondition.Stop
        Get
            Return moStop
        End Get
        Set(ByVal value As CStopBase)
            moStop = value
            ' Copies the new stop's settings into StopInfo; setting Nothing leaves StopInfo as it
            ' was, because RefreshStopInfo returns early.
            RefreshStopInfo()
        End Set
    End Property

    Public Property StopInfo As ITradeCondition.TypeStopInfo Implements ITradeCondition.StopInfo
        Get
            Return mtStopInfo
        End Get
        Set(ByVal value As ITradeCondition.TypeStopInfo)
            mtStopInfo = value
        End Set
    End Property

    Private ReadOnly Property HasOrders() As Boolean
        Get
            ' enuBoth counts both here and in HasStop, so a condition of that type writes an order
            ' block and also a stop block.
            Return ConditionType = ITradeCondition.enuConditionType.enuOrder OrElse ConditionType = ITradeCondition.enuConditionType.enuBoth
        End Get
    End Property

    Private ReadOnly Property HasStop() As Boolean
        Get
            ' A virtual condition whose VirtualType is not enuStop writes no stop block, even when
            ' moStop is set.
            Return (ConditionType = ITradeCondition.enuConditionType.enuVirtual OrElse ConditionType = ITradeCondition.enuConditionType.enuBoth) AndAlso
                VirtualType = ITradeCondition.enuVirtualType.enuStop
        End Get
    End Property

#Region "Binary"
    Public Sub ToBinary(ByVal oWriter As BinaryWriter) Implements ITradeCondition.ToBinary
        Dim nIndex As Integer
        ' Type codes go first as Int16, because HasOrders and HasStop depend on them and decide
        ' which blocks FromBinary reads next.
        oWriter.Write(CShort(ConditionType))
        oWriter.Write(CShort(VirtualType))
        If HasOrders Then
            ' Order block: an Int32 count, then each order's own layout.
            oWriter.Write(mcolOrders.Count)
            For Each oOrder As ITradePlanOrder In mcolOrders
                oOrder.ToBinary(oWriter)
            Next
        End If
        If HasStop Then
            ' The stop: its name (one length byte), its parameters by name, and its options.
            WriteShortString(oWriter, mtStopInfo.sName)
            ' Then nNumParams (name, Single) pairs from the StopInfo arrays; both arrays must hold
            ' at least nNumParams entries.
            oWriter.Write(mtStopInfo.nNumParams)
            For nIndex = 0 To mtStopInfo.nNumParams - 1
                WriteShortString(oWriter, mtStopInfo.asParamNames(nIndex))
                oWriter.Write(mtStopInfo.afParamValues(nIndex))
            Next
            oWriter.Write(CInt(mtStopInfo.nEntryCalcOption))
            oWriter.Write(mtStopInfo.bUseClosePrice)
            oWriter.Write(CShort(mtStopInfo.nUnit))
        End If
        oWriter.Write(ModifiedEntry)
        ' Dates go as OLE Automation doubles; a Date of Nothing is written as 0.
        oWriter.Write(DateSatisfied.ToOADate)
        oWriter.Write(DateModified.ToOADate)
        oWriter.Write(ConditionMet)
        oWriter.Write(Satisfied)
        oWriter.Write(NextStep)
        ' A null rule is written as "", since BinaryWriter.Write(String) throws on Nothing.
        oWriter.Write(If(VBARule, ""))
        oWriter.Write(StopAlwaysActive)
        oWriter.Write(SimBasedTesting)
        oWriter.Write(TestStopDuringTradingSession)
        oWriter.Write(MultiLegOrder)
        ' The multi-leg order enums are stored as Int16, while the stop's entry option above goes
        ' as Int32.
        oWriter.Write(CShort(MultiLegOrderType))
        oWriter.Write(CShort(MultiLegOrderTIF))
        oWriter.Write(MultiLegOrderLevel)
        oWriter.Write(CShort(MultiLegOrderLevelUnit))
        oWriter.Write(CShort(MultiLegOffsetDirection))
        oWriter.Write(MultiLegTimeLimit)
    End Sub

    ''' <summary>
    ''' The stop is made again from the SDK's stop collection by its name; a stop that is no
    ''' longer installed keeps its name and parameters in StopInfo only.
    ''' </summary>
    Public Sub FromBinary(ByVal oReader As BinaryReader, ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) Implements ITradeCondition.FromBinary
        Dim nIndex As Integer, nCount As Integer
        Dim oOrder As ITradePlanOrder
        Dim tInfo As ITradeCondition.TypeStopInfo

        ConditionType = CType(oReader.ReadInt16, ITradeCondition.enuConditionType)
        VirtualType = CType(oReader.ReadInt16, ITradeCondition.enuVirtualType)
        ' Cleared even when no order block follows, so a reused object keeps none of its earlier
        ' orders.
        mcolOrders.Clear()
        If HasOrders Then
            nCount = oReader.ReadInt32
            For nIndex = 0 To nCount - 1
                oOrder = New CTradePlanOrder
                oOrder.FromBinary(oReader)
                mcolOrders.Add(oOrder)
            Next
        End If
        If HasStop Then
            tInfo.sName = ReadShortString(oReader)
            tInfo.nNumParams = oReader.ReadInt32
            ' Both arrays get at least one slot: 3 parameters give upper bound 2, and 0 parameters
            ' give upper bound 0 with an unused slot, so the arrays are never Nothing.
            ReDim tInfo.asParamNames(Math.Max(tInfo.nNumParams - 1, 0))
            ReDim tInfo.afParamValues(Math.Max(tInfo.nNumParams - 1, 0))
            For nIndex = 0 To tInfo.nNumParams - 1
                tInfo.asParamNames(nIndex) = ReadShortString(oReader)
                tInfo.afParamValues(nIndex) = oReader.ReadSingle
            Next
            tInfo.nEntryCalcOption = CType(oReader.ReadInt32, INSStops.enuEntryCalcOptions)
            tInfo.bUseClosePrice = oReader.ReadBoolean
            tInfo.nUnit = CType(oReader.ReadInt16, enuPriceUnit)
            mtStopInfo = tInfo
            ' Dropped first, so a stop that can't be rebuilt leaves moStop Nothing rather than an
            ' earlier stop object.
            moStop = Nothing
            ' The stop is rebuilt only when both a collection and a utility are passed and the
            ' collection holds the stored name; that entry, as text, goes to CreateStop.
            If colStops IsNot Nothing AndAlso oOTUtility IsNot Nothing AndAlso colStops.ContainsKey(tInfo.sName) Then
                moStop = oOTUtility.CreateStop(CStr(colStops(tInfo.sName)))
                ' Pushes the stored parameters onto the new stop; StopInfo keeps the stored values
                ' rather than the new stop's.
                ApplyStopInfo()
            End If
        End If
        ModifiedEntry = oReader.ReadDouble
        DateSatisfied = Date.FromOADate(oReader.ReadDouble)
        DateModified = Date.FromOADate(oReader.ReadDouble)
        ConditionMet = oReader.ReadBoolean
        Satisfied = oReader.ReadBoolean
        NextStep = oReader.ReadInt32
        VBARule = oReader.ReadString
        StopAlwaysActive = oReader.ReadBoolean
        SimBasedTesting = oReader.ReadBoolean
        TestStopDuringTradingSession = oReader.ReadBoolean
        MultiLegOrder = oReader.ReadBoolean
        MultiLegOrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
        MultiLegOrderTIF = CType(oReader.ReadInt16, IOrder.enuTimeInForce)
        MultiLegOrderLevel = oReader.ReadDouble
        MultiLegOrderLevelUnit = CType(oReader.ReadInt16, IOrder.enuOffsetUnit)
        MultiLegOffsetDirection = CType(oReader.ReadInt16, IOrder.enuOffsetDirection)
        MultiLegTimeLimit = oReader.ReadInt32
    End Sub

    Private Shared Sub WriteShortString(ByVal oWriter As BinaryWriter, ByVal sText As String)
        If sText Is Nothing Then sText = ""
        ' Names longer than 255 characters are cut so that their length fits the single length
        ' byte.
        If sText.Length > 255 Then sText = sText.Substring(0, 255)
        oWriter.Write(CByte(sText.Length))
        ' Write(Char()) encodes through the writer's encoding, so the byte count can exceed the
        ' prefix; the prefix counts characters, which is what ReadChars expects.
        oWriter.Write(sText.ToCharArray)
    End Sub

    Private Shared Function ReadShortString(ByVal oReader As BinaryReader) As String
        ' One length byte (0 to 255), then exactly that many characters.
        Dim nLen As Integer = oReader.ReadByte
        Return New String(oReader.ReadChars(nLen))
    End Function
#End Region

#Region "Stop"
    ''' <summary>StopInfo from the stop: its name, parameters and options.</summary>
    Public Sub RefreshStopInfo() Implements ITradeCondition.RefreshStopInfo
        Dim tInfo As ITradeCondition.TypeStopInfo
        ' With no live stop, StopInfo is left untouched.
        If moStop Is Nothing Then Exit Sub
        tInfo.sName = moStop.Name
        tInfo.nNumParams = moStop.NumParameters
        ReDim tInfo.asParamNames(Math.Max(tInfo.nNumParams - 1, 0))
        ReDim tInfo.afParamValues(Math.Max(tInfo.nNumParams - 1, 0))
        For nIndex As Integer = 0 To tInfo.nNumParams - 1
            tInfo.asParamNames(nIndex) = moStop.ParameterName(nIndex)
            tInfo.afParamValues(nIndex) = moStop.ParameterValue(nIndex)
        Next
        tInfo.nEntryCalcOption = moStop.EntryCalcOption
        tInfo.bUseClosePrice = moStop.UseClosePrice
        tInfo.nUnit = moStop.Unit
        mtStopInfo = tInfo
    End Sub

    ''' <summary>The stored parameters onto a stop made again, by parameter name.</summary>
    Private Sub ApplyStopInfo()
        If moStop Is Nothing Then Exit Sub
        ' Only the indexes both sides have are walked, and a value is copied only where the names
        ' match at that index, ignoring case. With 3 stored parameters and a stop of 2, indexes 0
        ' and 1 are tried, and a parameter whose name differs keeps the stop's own value.
        For nIndex As Integer = 0 To Math.Min(mtStopInfo.nNumParams, moStop.NumParameters) - 1
            If StrComp(mtStopInfo.asParamNames(nIndex), moStop.ParameterName(nIndex), CompareMethod.Text) = 0 Then
                moStop.ParameterValue(nIndex) = mtStopInfo.afParamValues(nIndex)
            End If
        Next
        ' Entry option, close-price flag and unit are applied whether or not any names matched.
        moStop.EntryCalcOption = mtStopInfo.nEntryCalcOption
        moStop.UseClosePrice = mtStopInfo.bUseClosePrice
        moStop.Unit = mtStopInfo.nUnit
    End Sub

    ''' <summary>
    ''' Tests the stop on the last bar of the data: its level from the entry (or the last order
    ''' level), and whether the close has gone through it.
    ''' </summary>
    Public Function TestStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal dRecentOrderLevel As Double, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal aoPositions() As CPositionInfo, ByRef nExitRec As Integer, ByRef dCurrrentStopLevel As Double, ByRef dNextStopLevel As Double, ByRef bActive As Boolean, ByRef fThreshold As Single, ByRef nExitCode As Integer, ByRef bDirection As Boolean) As Boolean Implements ITradeCondition.TestStop
        Dim nActiveBar As Integer
        ' With no data the result is False and the ByRef outputs stay as they were passed.
        If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Return False
        ' The last bar's close serves as the tick price for TestTickStop.
        Return TestTickStop(oDP, oIndicators, bLong, nEntryRec, dRecentOrderLevel, oDP.Close(oDP.NumRec - 1), anLongAdvisor, anShortAdvisor, aoPositions, nExitRec, dCurrrentStopLevel, dNextStopLevel, fThreshold, bActive, nActiveBar)
    End Function

    ''' <summary>
    ''' A long plan's stop is hit when the price falls to or below its level, a short plan's when
    ''' it rises to or above it; a stop that always lies above the price (a target) the other way.
    ''' </summary>
    Public Function TestTickStop(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal bLong As Boolean, ByVal nEntryRec As Integer, ByVal dRecentOrderLevel As Double, ByVal dCurrentClose As Double, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByVal aoPositions() As CPositionInfo, ByRef nExitRec As Integer, ByRef dCurrentStopLevel As Double, ByRef dNextStopLevel As Double, ByRef fThreshold As Single, ByRef bActive As Boolean, ByRef nActiveBar As Integer) As Boolean Implements ITradeCondition.TestTickStop
        Dim fLevel As Single
        Dim nEndRec As Integer
        Dim bBelow As Boolean

        ' Without a live stop, for example one that could not be rebuilt from StopInfo, the result
        ' is False and the outputs are untouched.
        If moStop Is Nothing OrElse oDP Is Nothing OrElse oDP.NumRec <= 0 Then Return False
        nEndRec = oDP.NumRec - 1
        ' An entry record outside 0 to the last bar becomes the last bar: with 100 bars, -1 or 150
        ' both become 99.
        If nEntryRec < 0 OrElse nEntryRec > nEndRec Then nEntryRec = nEndRec
        ' CalculateParam fills fLevel; the lines below treat a level of 0 as an inactive stop and
        ' report no hit.
        moStop.CalculateParam(CSng(dRecentOrderLevel), fLevel, oDP, oIndicators, nEntryRec, nEndRec, bLong)
        dCurrentStopLevel = fLevel
        dNextStopLevel = fLevel
        bActive = fLevel <> 0
        nActiveBar = nEndRec
        If Not bActive Then Return False

        ' Long plans test below unless the stop is AlwaysAbove, and short plans test below only
        ' when it is AlwaysBelow. Long with level 95 and close 94.5 is a hit; short with level 105
        ' and close 105 is a hit through >=.
        bBelow = If(bLong, Not moStop.AlwaysAbove, moStop.AlwaysBelow)
        If bBelow Then
            TestTickStop = dCurrentClose <= fLevel
        Else
            TestTickStop = dCurrentClose >= fLevel
        End If
        ' Only a hit sets nExitRec, and always to the last bar.
        If TestTickStop Then nExitRec = nEndRec
    End Function

    Public Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oSystemPlot As CSystemPlotBase, ByVal oDisplaySettings As INSDisplaySettings, ByVal anLongScore() As Short, ByVal anShortScore() As Short) Implements ITradeCondition.Plot
        If moStop IsNot Nothing Then moStop.Plot(oDP, oSignals, oIndicators, oSystemPlot, anLongScore, anShortScore)
    End Sub

    ''' <summary>No condition of this program has a script rule (the editor makes order and stop conditions only), so none is met.</summary>
    Public Function TestVBA(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nMode As enuMode, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nEntryRec As Integer, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer) As Boolean Implements ITradeCondition.TestVBA
        Return False
    End Function

    Public Function TestVBA_Strategy(ByVal sStrategyName As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal nEntryRec As Integer, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef nExitRec As Integer) As Boolean Implements ITradeCondition.TestVBA_Strategy
        Return False
    End Function

    Public Function TestVBA_Strategy(ByVal sStrategyName As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nStep As Integer, ByVal nCondition As Integer, ByVal anLongScore() As Short, ByVal anShortScore() As Short) As Boolean() Implements ITradeCondition.TestVBA_Strategy
        ' An all-False array with one entry per bar: 250 bars give 250 entries, and no data gives
        ' one.
        Dim abResult(Math.Max(If(oDP Is Nothing, 0, oDP.NumRec) - 1, 0)) As Boolean
        Return abResult
    End Function

    Public Function NeedsCurrentData() As Boolean Implements ITradeCondition.NeedsCurrentData
        ' HasStop already requires VirtualType enuStop, so this is True for any VirtualType but
        ' enuNone, even on an order-only condition.
        Return HasStop OrElse VirtualType <> ITradeCondition.enuVirtualType.enuNone
    End Function
#End Region

#Region "Summaries and checks"
    Public Function ConditionSummary() As String Implements ITradeCondition.ConditionSummary
        ' A virtual or both condition gives the stop's stored name, the rule text, or the
        ' VirtualType name without its first three characters (enuNone gives "None"); any other
        ' type gives "".
        Select Case ConditionType
            Case ITradeCondition.enuConditionType.enuOrder
                Return TL("Orders")
            Case ITradeCondition.enuConditionType.enuVirtual, ITradeCondition.enuConditionType.enuBoth
                If HasStop Then Return mtStopInfo.sName
                If VirtualType = ITradeCondition.enuVirtualType.enuVBA Then Return VBARule
                Return VirtualType.ToString.Substring(3)
        End Select
        Return ""
    End Function

    Public Function OrdersSummary(ByVal bInTrade As Boolean, ByVal fInitialQuantity As Single, ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal bShortHand As Boolean) As String Implements ITradeCondition.OrdersSummary
        Dim asText As New List(Of String)
        For Each oOrder As ITradePlanOrder In mcolOrders
            asText.Add(oOrder.OrderSummary(bInTrade, fInitialQuantity, oDP, nRec, bShortHand))
        Next
        Return String.Join(", ", asText)
    End Function

    Public Function ValidateCondition(ByVal nCurrentStep As Integer, ByVal nCurrentCondition As Integer, ByVal nTotalSteps As Integer, ByVal bCustom As Boolean, ByRef sError As String) As Boolean Implements ITradeCondition.ValidateCondition
        ' Checks run in a fixed order and stop at the first failure; messages number steps and
        ' conditions from 1, so index 0 shows as 1.
        If ConditionType = ITradeCondition.enuConditionType.enuUndefined Then
            sError = TL("Step %1: condition %2 has no type.", CStr(nCurrentStep + 1), CStr(nCurrentCondition + 1))
            Return False
        End If
        If HasOrders AndAlso mcolOrders.Count = 0 Then
            sError = TL("Step %1: condition %2 has no orders.", CStr(nCurrentStep + 1), CStr(nCurrentCondition + 1))
            Return False
        End If
        ' Either a live stop or a stored name passes, so a stop that could not be rebuilt still
        ' validates.
        If HasStop AndAlso moStop Is Nothing AndAlso String.IsNullOrEmpty(mtStopInfo.sName) Then
            sError = TL("Step %1: condition %2 has no stop.", CStr(nCurrentStep + 1), CStr(nCurrentCondition + 1))
            Return False
        End If
        ' NextStep must lie in 0 to nTotalSteps - 1: with 4 steps, 4 fails and 0 passes.
        If NextStep >= nTotalSteps OrElse NextStep < 0 Then
            sError = TL("Step %1: condition %2 goes to a step that does not exist.", CStr(nCurrentStep + 1), CStr(nCurrentCondition + 1))
            Return False
        End If
        ' Each order checks itself last and writes its own message into sError.
        For Each oOrder As ITradePlanOrder In mcolOrders
            If Not oOrder.ValidateOrder(nCurrentStep, nCurrentCondition, nTotalSteps, sError) Then Return False
        Next
        Return True
    End Function

    Public Function HasAdjustableOrders() As Boolean Implements ITradeCondition.HasAdjustableOrders
        For Each oOrder As ITradePlanOrder In mcolOrders
            ' Counts only orders not yet filled and of a stop or limit kind.
            If Not oOrder.OrderFilled AndAlso (COrderUtils.IsStopOrder(oOrder.OrderType) OrElse COrderUtils.IsLimitOrder(oOrder.OrderType)) Then Return True
        Next
        Return False
    End Function

    Public Function CompareTo(ByVal oTradeCondition As ITradeCondition, ByVal bInvertVBAFormulae As Boolean) As Integer Implements ITradeCondition.CompareTo
        Dim nResult As Integer
        If oTradeCondition Is Nothing Then Return 1
        ' Keys in order: condition type, virtual type, next step, stop name ignoring case, rule
        ' text (skipped when bInvertVBAFormulae is True), order count, then each pair of orders;
        ' the first nonzero result wins.
        nResult = CInt(ConditionType).CompareTo(CInt(oTradeCondition.ConditionType))
        If nResult = 0 Then nResult = CInt(VirtualType).CompareTo(CInt(oTradeCondition.VirtualType))
        If nResult = 0 Then nResult = NextStep.CompareTo(oTradeCondition.NextStep)
        If nResult = 0 Then nResult = String.Compare(mtStopInfo.sName, oTradeCondition.StopInfo.sName, StringComparison.OrdinalIgnoreCase)
        If nResult = 0 AndAlso Not bInvertVBAFormulae Then nResult = String.Compare(VBARule, oTradeCondition.VBARule, StringComparison.Ordinal)
        If nResult = 0 Then nResult = mcolOrders.Count.CompareTo(oTradeCondition.Orders.Count)
        ' A pair of orders is compared only while nResult is still 0, which needs equal counts, so
        ' indexing the other list stays in range.
        For nIndex As Integer = 0 To mcolOrders.Count - 1
            If nResult <> 0 Then Exit For
            nResult = mcolOrders(nIndex).CompareTo(oTradeCondition.Orders(nIndex))
        Next
        Return nResult
    End Function

    Public Function Clone(ByVal colStops As SortedList, ByVal oOTUtility As IOTUtility) As ITradeCondition Implements ITradeCondition.Clone
        ' Copies through the binary form, so the clone's orders are new objects and its stop is
        ' rebuilt by the same name lookup FromBinary uses.
        Dim oStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oStream)
        Dim oClone As New CTradeCondition
        ToBinary(oWriter)
        ' Rewinds so that the clone reads from the first byte.
        oStream.Position = 0
        oClone.FromBinary(New BinaryReader(oStream), colStops, oOTUtility)
        If oClone.Stop Is Nothing AndAlso moStop IsNot Nothing Then
            ' A stop the collection does not name is made again from its own class.
            oClone.moStop = CType(Activator.CreateInstance(moStop.GetType), CStopBase)
            oClone.ApplyStopInfo()
        End If
        ' These three are outside the binary form and so are copied by hand; the clone starts
        ' Adjusting as False and AdjustedOffset as 0.
        oClone.PriorDateModified = PriorDateModified
        oClone.PriorModifiedEntry = PriorModifiedEntry
        oClone.Saved = Saved
        Return oClone
    End Function

    ''' <summary>Forgets what was sent and met, so the condition can run again.</summary>
    Public Sub Clean() Implements ITradeCondition.Clean
        ' Dates set to Nothing become Date.MinValue. The orders stay in the list with their
        ' definitions, and only their sending and fill state is wiped.
        ConditionMet = False
        Satisfied = False
        DateSatisfied = Nothing
        DateModified = Nothing
        ModifiedEntry = 0
        Adjusting = False
        AdjustedOffset = 0
        For Each oOrder As ITradePlanOrder In mcolOrders
            oOrder.OrderSubmitted = False
            oOrder.OrderFilled = False
            oOrder.OrderError = False
            oOrder.OrderToken = ""
            oOrder.OrderNumber = ""
            oOrder.ExecutedPrice = 0
            oOrder.SubmittedPrice = 0
            oOrder.SubmittedStopPrice = 0
            oOrder.DateSubmitted = Nothing
            oOrder.DateExecuted = Nothing
        Next
    End Sub
#End Region

#Region "Orders"
    Public Function OrderByNumber(ByVal sOrderNumber As String) As ITradePlanOrder Implements ITradeCondition.OrderByNumber
        ' Gives Nothing when no order matches, and the first in list order when several do.
        Return mcolOrders.Find(Function(o) o.OrderNumber = sOrderNumber)
    End Function

    Public Function OrderByToken(ByVal sOrderNumber As String) As ITradePlanOrder Implements ITradeCondition.OrderByToken
        ' Matches on OrderToken, whatever the parameter is called.
        Return mcolOrders.Find(Function(o) o.OrderToken = sOrderNumber)
    End Function

    Public Sub RemoveOrderByNumber(ByVal sOrderNumber As String) Implements ITradeCondition.RemoveOrderByNumber
        ' Removes every match, so duplicate numbers all go; an unknown number removes nothing.
        mcolOrders.RemoveAll(Function(o) o.OrderNumber = sOrderNumber)
    End Sub

    Public Sub RemoveOrderByToken(ByVal sOrderToken As String) Implements ITradeCondition.RemoveOrderByToken
        mcolOrders.RemoveAll(Function(o) o.OrderToken = sOrderToken)
    End Sub

    Public Function SubmittedOrders() As List(Of ITradePlanOrder) Implements ITradeCondition.SubmittedOrders
        ' Each call builds a new list holding the same order objects.
        Return mcolOrders.FindAll(Function(o) o.OrderSubmitted)
    End Function

    Public Function ExecutedOrders() As List(Of ITradePlanOrder) Implements ITradeCondition.ExecutedOrders
        Return mcolOrders.FindAll(Function(o) o.OrderFilled)
    End Function

    Public Function LegOrders(ByVal nLegID As Integer) As List(Of ITradePlanOrder) Implements ITradeCondition.LegOrders
        Return mcolOrders.FindAll(Function(o) o.LegID = nLegID)
    End Function

    Public Function Orders() As List(Of ITradePlanOrder) Implements ITradeCondition.Orders
        ' The live list: adding or removing through it changes the condition and what ToBinary
        ' writes.
        Return mcolOrders
    End Function

    Public Function OrdersCopy() As List(Of ITradePlanOrder) Implements ITradeCondition.OrdersCopy
        Return New List(Of ITradePlanOrder)(mcolOrders)
    End Function

    ''' <summary>Opening orders (buy, sell short) ahead of the closing ones.</summary>
    Public Function OrdersCopyOpeningFirst() As List(Of ITradePlanOrder) Implements ITradeCondition.OrdersCopyOpeningFirst
        Dim colCopy As List(Of ITradePlanOrder) = OrdersCopy()
        ' Boolean.CompareTo ranks False before True, so comparing b to a puts opening orders
        ' first: with a opening and b closing, False.CompareTo(True) = -1 and a comes first.
        ' List.Sort is not stable, so orders of the same kind may change places.
        colCopy.Sort(Function(a, b) IsOpening(b).CompareTo(IsOpening(a)))
        Return colCopy
    End Function

    Public Function OrdersCopyClosingFirst() As List(Of ITradePlanOrder) Implements ITradeCondition.OrdersCopyClosingFirst
        Dim colCopy As List(Of ITradePlanOrder) = OrdersCopy()
        ' The same key with a and b swapped, so closing orders come first.
        colCopy.Sort(Function(a, b) IsOpening(a).CompareTo(IsOpening(b)))
        Return colCopy
    End Function

    ''' <summary>Buying orders ahead of the selling ones.</summary>
    Public Function OrdersCopyLongFirst() As List(Of ITradePlanOrder) Implements ITradeCondition.OrdersCopyLongFirst
        Dim colCopy As List(Of ITradePlanOrder) = OrdersCopy()
        ' Buying orders come first, by the same reversed comparison on CTradePlanUtils.IsBuy.
        colCopy.Sort(Function(a, b) CTradePlanUtils.IsBuy(b.OrderAction).CompareTo(CTradePlanUtils.IsBuy(a.OrderAction)))
        Return colCopy
    End Function

    Private Shared Function IsOpening(ByVal oOrder As ITradePlanOrder) As Boolean
        ' Only enuBuy and enuSellShort count as opening; every other action sorts as closing.
        Return oOrder.OrderAction = IOrder.enuOrderAction.enuBuy OrElse oOrder.OrderAction = IOrder.enuOrderAction.enuSellShort
    End Function
#End Region

End Class
