Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The stop engine's walk over a signal line (ApplyStops), the creation of a stop from its table
''' row (InitStop) and the re-entry execution's preparation: the parts of CBlockStops that its
''' analysis, the system testing and the advisor filtering call and the other files do not hold.
''' </summary>
Partial Public Class CBlockStops

    ''' <summary>
    ''' Applies the stops to a signal line held per record (anSig, changed in place): every entry
    ''' gets its exit marked. Returns False when there was nothing to apply them to.
    ''' </summary>
    Public Function ApplyStops(ByVal oDP As CNSDPBase, ByRef anSig() As Integer, ByVal anLongScore() As Short, ByVal anShortScore() As Short, _
                               ByVal nNumSig As Integer, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                               ByVal bUseRepeatingSignals As Boolean, ByVal bAllTrades As Boolean) As Boolean
        Dim aoOrders() As COrderStrategy = Nothing
        If anSig Is Nothing OrElse oDP Is Nothing OrElse oDP.NumRec = 0 Then Return False
        ApplyStops(oDP, Nothing, Nothing, 0, Nothing, anLongScore, anShortScore, anSig, Nothing, nNumSig, aoOrders, _
                   nStartRec, nEndRec, bUseRepeatingSignals, bAllTrades, mbMechanicalExits, False, True)
        Return True
    End Function

    ''' <summary>
    ''' Walks the signal line from nStartRec to nEndRec: at each entry signal that the entry
    ''' settings allow, the stops (and the exit signals anExitSig, the reversing signals) give the
    ''' exit, which is marked in anSig; the next entry is looked for from the exit bar on, unless
    ''' bOneOrderOnly (the strategies' vote asks for the one trade of the signal at nStartRec).
    ''' Unless bSignalsOnly, each trade becomes an order with its trade plan and profit
    ''' (CreateOrders). Returns the number of orders.
    ''' </summary>
    Friend Function ApplyStops(ByVal oDP As CNSDPBase, ByVal anTBO() As Integer, ByVal afClose() As Single, ByVal nNumBarsPerYear As Integer, _
                               ByVal tCommissions As TypeTradeCommissions, ByVal anLongScore() As Short, ByVal anShortScore() As Short, _
                               ByRef anSig() As Integer, ByVal anExitSig() As Integer, ByVal nNumSig As Integer, _
                               ByRef aoOrders() As COrderStrategy, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                               ByVal bUseRepeatingSignals As Boolean, ByVal bAllTrades As Boolean, ByVal bMechanicalExits As Boolean, _
                               ByVal bOneOrderOnly As Boolean, Optional ByVal bSignalsOnly As Boolean = False) As Integer
        Dim colOrders As New List(Of COrderStrategy)
        Dim nCache As Integer, nRec As Integer, nEntryRec As Integer, nExitRec As Integer
        Dim bLong As Boolean, bEnter As Boolean
        Dim nState As enuSignalState = enuSignalState.None
        Dim tExits As tPSTD
        Dim fLossLevel As Single, fProfitLevel As Single
        Dim sLossStop As String = String.Empty, sProfitStop As String = String.Empty
        Dim asStops() As String = Nothing, afStopLevels() As Single = Nothing, abStopActive() As Boolean = Nothing

        If anSig Is Nothing OrElse oDP.NumRec = 0 Then Return 0
        If mcolStops Is Nothing Then mcolStops = New SortedList
        nEndRec = Math.Min(nEndRec, Math.Min(anSig.Length, oDP.NumRec) - 1)
        If nStartRec < 0 Then nStartRec = 0
        If nEndRec < nStartRec Then Return 0

        nCache = GetCachedExits(oDP, nEndRec)
        nRec = nStartRec
        Do While nRec <= nEndRec
            ' A reversal on the exit bar enters from there in the state's direction; otherwise the
            ' bar's own direction decides.
            If nState = enuSignalState.InLong Or nState = enuSignalState.InShort Then
                bLong = (nState = enuSignalState.InLong)
                bEnter = True
            Else
                bEnter = EntryAllowed(anSig(nRec), bLong)
            End If

            If Not bEnter Then
                nRec += 1
                Continue Do
            End If

            nEntryRec = nRec
            nState = enuSignalState.None
            Cache_CalculateExit(nCache, tExits, oDP, bLong, nEntryRec, nEndRec, oDP.Close(nEntryRec), anLongScore, anShortScore)
            TradeCalculate(bLong, bUseRepeatingSignals, bAllTrades, mtExitExecution.mnExecution, oDP, nEndRec, _
                           nEntryRec, nExitRec, tExits, fLossLevel, sLossStop, fProfitLevel, sProfitStop, anSig, anExitSig, nState, _
                           asStops, afStopLevels, abStopActive)

            If Not bSignalsOnly Then
                colOrders.Add(NewOrder(oDP, bLong, nRec, nExitRec, nEndRec, tExits, fLossLevel, fProfitLevel, asStops, afStopLevels, abStopActive))
            End If
            If bOneOrderOnly Then Exit Do

            ' The search goes on from the exit bar: from the bar itself when a reversal entered
            ' there, from the next bar otherwise.
            If nExitRec <= nRec Then
                nRec += 1
                nState = enuSignalState.None
            ElseIf nState = enuSignalState.InLong Or nState = enuSignalState.InShort Then
                nRec = nExitRec
            Else
                nRec = nExitRec + 1
            End If
        Loop

        If bSignalsOnly Then Return 0
        aoOrders = colOrders.ToArray()
        ' Each order's fill bar carries its order entry bit, as the trade plans mark theirs: the
        ' chart's stops (Plot) find the trades by it.
        For Each oOrder As COrderStrategy In aoOrders
            If (anSig(oOrder.nEntryRec) And modSignals.SIG_ORDER_MASK) = 0 Then anSig(oOrder.nEntryRec) = anSig(oOrder.nEntryRec) Or If(oOrder.bLong, modSignals.SIG_ORDER_ENTER_LONG, modSignals.SIG_ORDER_ENTER_SHORT)
        Next
        If aoOrders.Length > 0 Then CreateOrders(oDP, tCommissions, anTBO, nNumBarsPerYear, anSig, aoOrders.Length, aoOrders)
        Return aoOrders.Length
    End Function

    ''' <summary>True when nSig holds exactly one direction that the entry settings trade; bLong tells which.</summary>
    Private Function EntryAllowed(ByVal nSig As Integer, ByRef bLong As Boolean) As Boolean
        Dim bIsLong As Boolean = (nSig And modSignals.SIG_LONG) <> 0
        Dim bIsShort As Boolean = (nSig And modSignals.SIG_SHORT) <> 0
        If bIsLong = bIsShort Then Return False
        bLong = bIsLong
        Select Case mtEntryExecution.mnEnterTrades
            Case enumEnterTrades.enuLongs : Return bLong
            Case enumEnterTrades.enuShorts : Return Not bLong
            Case Else : Return True
        End Select
    End Function

    ''' <summary>
    ''' The order of one trade: filled at the close of the signal bar, or at the next open under
    ''' market-on-open execution; closed at the stop level that fired, or at the exit bar's close.
    ''' A trade still open at the last bar is marked as such (end of data).
    ''' </summary>
    Private Function NewOrder(ByVal oDP As CNSDPBase, ByVal bLong As Boolean, ByVal nSigEntryRec As Integer, ByVal nSigExitRec As Integer, ByVal nEndRec As Integer, _
                              ByVal tExits As tPSTD, ByVal fLossLevel As Single, ByVal fProfitLevel As Single, _
                              ByVal asStops() As String, ByVal afStopLevels() As Single, ByVal abStopActive() As Boolean) As COrderStrategy
        Dim oOrder As New COrderStrategy
        With oOrder
            .bLong = bLong
            .bMechanical = mbMechanicalExits
            .nSigEntryRec = nSigEntryRec
            .dSigEntryDate = oDP.Date(nSigEntryRec)
            .nEntryRec = nSigEntryRec
            .fEntryValue = oDP.Close(nSigEntryRec)
            If mtEntryExecution.mnExecution = enumEntryExecution.enuMarketOnOpen AndAlso nSigEntryRec < nEndRec Then
                .nEntryRec = nSigEntryRec + 1
                .fEntryValue = oDP.Open(.nEntryRec)
            End If
            .dEntryDate = oDP.Date(.nEntryRec)
            .nEntryExecution = mtEntryExecution.mnExecution
            .fEntryExchangeRate = 1
            .nSigExitRec = nSigExitRec
            .dSigExitDate = oDP.Date(nSigExitRec)
            .nExitRec = nSigExitRec
            .dExitDate = oDP.Date(nSigExitRec)
            .fExitExchangeRate = 1
            If fLossLevel > 0 AndAlso fLossLevel <> fProfitLevel Then
                .fExitValue = fLossLevel
            ElseIf fProfitLevel > 0 Then
                .fExitValue = fProfitLevel
            Else
                .fExitValue = oDP.Close(nSigExitRec)
            End If
            .nExitExecution = tExits.sigExit
            If nSigExitRec >= nEndRec AndAlso fLossLevel = 0 AndAlso fProfitLevel = 0 Then .nExitExecution = enuStops.enuStopEndOfData
            .asStops = asStops
            .afStopLevels = afStopLevels
            .abStopActive = abStopActive
        End With
        Return oOrder
    End Function

    ''' <summary>
    ''' Creates the stop sObjectName from its row of the stops table: enabled and optimized as the
    ''' row says, with its parameter ranges from the row's parameters and its default values set.
    ''' </summary>
    Private Sub InitStop(ByVal oRow As DataRow, ByVal sObjectName As String, ByRef oStop As CStopBase, ByRef tStopInfo As TypeStopInfo)
        oStop = CVotingEngineLib.CreateStopObject(sObjectName)
        tStopInfo = New TypeStopInfo(oStop)
        tStopInfo.bEnabled = CBool(oRow.Item("Enabled"))
        tStopInfo.bOptimize = CBool(oRow.Item("Optimize"))
        InitStopParameters(tStopInfo, oRow.GetChildRows("Parameters"))
        tStopInfo.afOptParam = CType(tStopInfo.afDefParam.Clone(), Single())
        SetStopParams(oStop, tStopInfo.afDefParam)
    End Sub

    ''' <summary>
    ''' The re-entry execution's parameters for this run: the saved optimized ones when it is
    ''' optimized and a result is stored, its defaults otherwise. Returns bOptimize.
    ''' </summary>
    Private Function PrepareReEntryExecution(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal tSettings As TypeAnalyzeSettings, ByVal oProfitData As IProfitData, ByVal bOptimize As Boolean, ByVal nPass As enuNeuralNetworkPass, ByVal anSig() As Int32, ByVal anLongScore() As Int16, ByVal anShortScore() As Int16, ByVal nNumSig As Int32, ByVal nBegBT As Int32, ByVal nLenBT As Int32, ByVal nBegFT As Int32, ByVal nLenFT As Int32) As Boolean
        If mtReEntryExecution.afDefParam Is Nothing Then Return bOptimize
        ReDim mtReEntryExecution.afOptParam(mtReEntryExecution.afDefParam.Length - 1)
        If Not (mtReEntryExecution.bOptimize AndAlso CStrategyBlockUtils.LoadResult(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "ReEntry", mtReEntryExecution.msName, tSettings, mtReEntryExecution.afOptParam)) Then
            mtReEntryExecution.afDefParam.CopyTo(mtReEntryExecution.afOptParam, 0)
        End If
        Return bOptimize
    End Function

End Class
