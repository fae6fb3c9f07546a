' Builds the bar-by-bar advisor report for voting signals, replays each enabled order's span for
' plotting, reads live stops for a trade still open on the last bar, and keeps the registry of
' enabled timeframes. DoAdvisor is Shared and works only from its arguments. It scans the orders
' for one record, builds two parallel text columns of labels and values, and can show them in a
' modal form. PlotOrders, GetActiveStops and StrategyTemplate map each order to its strategy block
' through the order's sSource ID. The period members all share mcolPeriods, so periods must be
' added before Period or IsTimeframeEnabled can find them.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports VTGeneticAlgorithmSolver110
Imports VTIndicators110
Imports VTStops110
Imports QuareRo
Imports VTReportingEngine110
Imports VTVotingEngine110.StrategyManagerAnalysisTools


Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase
    Implements IStrategyManager

    ''' <summary>
    ''' Reports what the voting signals did on record lRec and returns the ADV of the order that
    ''' spans that record, or 0 when no order spans it. One pass over the orders finds the order
    ''' that enters at lRec and the order that exits at lRec. Each one found becomes a text block,
    ''' and the form is shown only when bShowForm is set and at least one block was built.
    ''' </summary>
    Public Shared Function DoAdvisor(ByVal oDP As CNSDPBase, ByVal oSignals As INSVotingSignals, _
                                     ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, _
                        ByVal nCompression As Short, ByVal lRec As Integer, _
                        ByVal bShowForm As Boolean) As Integer
        Dim j As Integer
        Dim nNumEnableStrategies As Integer
        Dim nNumVotedSignals As Integer
        Dim alExitRecs() As Integer
        Dim anExitSignalDirs() As Short
        Dim alVoteExitRecs() As Integer
        Dim aoStrategies() As COrderStrategy
        Dim asChildUniqueIDs() As String
        Dim sLongSignal As String = Nothing
        Dim sShortSignal As String = Nothing
        Dim sShortString As String = "ddd MMM d, yyyy"
        Dim nSign As enuSigSign
        Dim bNotFilled As Boolean
        Dim nNumVoteSignalSources As Integer
        Dim lVoteStopFlags As Long
        Dim nADV As Short
        Dim oOrder As COrderStrategy
        Dim oEntryOrder As COrderStrategy
        Dim oExitOrder As COrderStrategy
        Dim i As Integer
        Dim k As Integer
        Dim sDispSym As String
        Dim sLongSignal2 As String = Nothing
        Dim sShortSignal2 As String = Nothing


        Dim sUniqueID As String = ""
        Dim sUniqueID2 As String = ""
        Dim sError As String = ""

        Try
            ' A result of zero means oSignals is itself the only source, and oSignals.UniqueId
            ' names the strategy. Otherwise asChildUniqueIDs is read with the same index i as
            ' alExitRecs, so the two arrays are taken to run in parallel.
            nNumVoteSignalSources = oSignals.VotedSignalsSource(nPeriodicity, nCompression, asChildUniqueIDs)

            nADV = 0
            nNumEnableStrategies = oSignals.GetOrders(nPeriodicity, nCompression, aoStrategies)
            ' When there are no enabled orders, the function leaves before DoAdvisor is assigned,
            ' so it returns 0 and no form is shown.
            If nNumEnableStrategies <= 0 Then Exit Function
            ' The same anExitSignalDirs array is passed for both direction arguments. Only
            ' alVoteExitRecs and alExitRecs are read below, and only their first nNumVotedSignals
            ' entries.
            nNumVotedSignals = oSignals.VotedSignals(nPeriodicity, nCompression, alVoteExitRecs, alExitRecs, anExitSignalDirs, anExitSignalDirs)

            ' The local copy is sized from aoStrategies' own length, and the loop below reads only
            ' its first nNumEnableStrategies orders.
            Dim aoOrders(aoStrategies.GetLength(0) - 1) As COrderStrategy
            aoStrategies.CopyTo(aoOrders, 0)

            ' Forex and index symbols show prices with the current culture's currency symbol in
            ' front. Every other symbol type gets no prefix.
            If oSignals.SymbolType = enuSymbolType.enuSymbolTypeForex Or oSignals.SymbolType = enuSymbolType.enuSymbolTypeIndex Then
                sDispSym = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol
            Else
                sDispSym = ""
            End If

            For j = 0 To nNumEnableStrategies - 1
                oOrder = aoOrders(j)

                ' An order spans lRec from its signal bar through its exit bar, and nExitRec = 0
                ' counts as still open. For example, nSigEntryRec 120 with nExitRec 0 spans lRec
                ' 150. When several orders span lRec, the last one in the array sets nADV.
                If oOrder.nSigEntryRec <= lRec And (lRec <= oOrder.nExitRec Or oOrder.nExitRec = 0) Then nADV = oOrder.nADV

                ' Either the signal bar or the fill bar landing on lRec makes this the entry
                ' order. With child sources, the strategy name comes from the voted signal whose
                ' exit record equals lRec. If no voted signal matches, sUniqueID keeps its earlier
                ' value, and stays "" if nothing set it before.
                If oOrder.nSigEntryRec = lRec Or oOrder.nEntryRec = lRec Then
                    oEntryOrder = oOrder
                    If nNumVoteSignalSources = 0 Then
                        sUniqueID = oSignals.UniqueId
                    Else
                        For i = 0 To nNumVotedSignals - 1
                            If CInt(alExitRecs.GetValue(i)) = lRec Then
                                sUniqueID = CStr(asChildUniqueIDs.GetValue(i))
                                Exit For
                            End If
                        Next i
                    End If
                End If

                ' Only orders with trade-plan legs can become the exit order, so every later use
                ' of oExitOrder can count on aoOrderTradePlan having at least one leg.
                If oOrder.nSigExitRec = lRec Or oOrder.nExitRec = lRec Then
                    If oOrder.aoOrderTradePlan IsNot Nothing AndAlso oOrder.aoOrderTradePlan.Length > 0 Then
                        For i = 0 To nNumVotedSignals - 1
                            If CInt(alExitRecs.GetValue(i)) = lRec Then
                                If nNumVoteSignalSources = 0 Then
                                    sUniqueID2 = oSignals.UniqueId
                                Else
                                    sUniqueID2 = CStr(asChildUniqueIDs.GetValue(i))
                                End If
                                oExitOrder = oOrder
                                ' Walks back from the matching vote toward index 0 and keeps the
                                ' first vote record that has any SIG_EXIT_MASK bit set. For
                                ' example, with i = 3, if entries 3 and 2 have no exit bits but
                                ' entry 1 does, the flags come from entry 1. If no entry has exit
                                ' bits, lVoteStopFlags stays 0.
                                lVoteStopFlags = 0
                                k = i
                                Do
                                    If (CLng(alVoteExitRecs.GetValue(k)) And modSignals.SIG_EXIT_MASK) <> 0 Then
                                        lVoteStopFlags = CLng(alVoteExitRecs.GetValue(k))
                                    End If
                                    k = k - 1
                                Loop While k >= 0 And lVoteStopFlags = 0
                                Exit For
                            End If
                        Next
                    End If


                End If
            Next j

            ' Intraday data appends the clock time, so a date formats as "ddd MMM d, yyyy h:mm
            ' tt". This format is also used for the form title.
            If CPeriod.IsIntradayPeriodicity(oDP.Period.BasePeriodicity) Then
                sShortString = sShortString & " h:mm tt"
            End If

            ' The entry block fills two strings in step: sLongSignal holds the labels and
            ' sLongSignal2 holds the values, one line each. Every label line added needs exactly
            ' one value line added, or the columns fall out of alignment.
            If sUniqueID <> "" Then

                Dim bIsCashTrade As Boolean = False
                Dim bDoNotFill As Boolean = False

                Dim blnMultiplePositions As Boolean
                If oEntryOrder.aoOrderTradePlan IsNot Nothing AndAlso oEntryOrder.aoOrderTradePlan.Length > 0 Then
                    blnMultiplePositions = True
                End If

                ' The trade counts as a cash trade if any leg trades a cash-equivalent symbol.
                ' bDoNotFill is set for market-on-open execution, or when the first leg's
                ' condition contains the market-close order type name (compared
                ' case-insensitively). In that case the signal date is shown instead of a fill
                ' date.
                If blnMultiplePositions Then
                    For i = 0 To oEntryOrder.aoOrderTradePlan.Length - 1
                        If Not oEntryOrder.aoOrderTradePlan(i).oTradeOnSymbolX Is Nothing Then
                            If oEntryOrder.aoOrderTradePlan(i).oTradeOnSymbolX.nSymbolType = enuSymbolType.enuCashEq Then
                                bIsCashTrade = True
                                Exit For
                            End If
                        End If
                    Next i
                    If oEntryOrder.nEntryExecution = CBlockStops.enumEntryExecution.enuMarketOnOpen OrElse InStr(oEntryOrder.aoOrderTradePlan(0).sCondition, COrderUtils.OrderTypeToString(IOrder.enuOrderType.enuMarketClose), CompareMethod.Text) > 0 Then bDoNotFill = True
                End If

                If oEntryOrder.bLong = True Then
                    nSign = enuSigSign.enuLong
                    sLongSignal = "LONG SIGNAL: " & vbCrLf
                    sLongSignal2 = oDP.Symbol & vbCrLf

                Else
                    nSign = enuSigSign.enuShort
                    sLongSignal = "SHORT SIGNAL: " & vbCrLf
                    sLongSignal2 = oDP.Symbol & vbCrLf

                End If
                sLongSignal = sLongSignal & "Strategy:" & vbCrLf
                sLongSignal2 = sLongSignal2 & sUniqueID & vbCrLf

                ' The signaled entry date gets its own line only when the signal bar differs from
                ' the fill bar.
                If oEntryOrder.nSigEntryRec <> oEntryOrder.nEntryRec Then
                    sLongSignal = sLongSignal & "Signaled Entry Date:" & vbCrLf
                    sLongSignal2 = sLongSignal2 & Format$(oDP.Date(oEntryOrder.nSigEntryRec), sShortString) & vbCrLf

                End If

                ' The date and price lines appear only when nExitRec is at least nEntryRec. For
                ' example, nEntryRec 0 with nExitRec 0 qualifies.
                If oEntryOrder.nExitRec >= oEntryOrder.nEntryRec Then
                    If blnMultiplePositions Then
                        sLongSignal = sLongSignal & "Entry Date:" & vbCrLf

                    Else
                        sLongSignal = sLongSignal & "Signal Date:" & vbCrLf

                    End If
                    ' The displayed date comes from the first rule that applies. A do-not-fill
                    ' order shows its signal bar. An order with legs shows the first leg's date,
                    ' or "Not Filled" when that date is still the default. With no legs, nEntryRec
                    ' <= 0 means "Not Filled", and any other value shows that bar's date.
                    If bDoNotFill Then
                        sLongSignal2 = sLongSignal2 & Format$(oDP.Date(oEntryOrder.nSigEntryRec), sShortString) & vbCrLf

                    ElseIf Not oEntryOrder.aoOrderTradePlan Is Nothing AndAlso oEntryOrder.aoOrderTradePlan.Length > 0 Then
                        If oEntryOrder.aoOrderTradePlan(0).dDate = Nothing Then
                            sLongSignal2 = sLongSignal2 & "Not Filled" & vbCrLf
                            bNotFilled = True

                        Else
                            sLongSignal2 = sLongSignal2 & Format$(oEntryOrder.aoOrderTradePlan(0).dDate, sShortString) & vbCrLf

                        End If
                    ElseIf oEntryOrder.nEntryRec <= 0 Then
                        sLongSignal2 = sLongSignal2 & "Not Filled" & vbCrLf
                        bNotFilled = True
                    Else
                        sLongSignal2 = sLongSignal2 & Format$(oDP.Date(oEntryOrder.nEntryRec), sShortString) & vbCrLf
                    End If
                    ' A price or value line is added only for orders with legs. A pair trader
                    ' shows the spread of legs 0 and 1, using the pair weights at the signal entry
                    ' bar, so such an order needs at least two legs.
                    If Not bNotFilled Then
                        If blnMultiplePositions AndAlso bIsCashTrade Then
                            sLongSignal = sLongSignal & "Entry Value:" & vbCrLf
                            sLongSignal2 = sLongSignal2 & sDispSym & oEntryOrder.fEntryValue & vbCrLf

                        ElseIf blnMultiplePositions Then
                            sLongSignal = sLongSignal & "Entry Price:" & vbCrLf
                            sLongSignal2 = sLongSignal2 & sDispSym
                            If Not oEntryOrder.aoOrderTradePlan Is Nothing AndAlso oEntryOrder.aoOrderTradePlan.Length > 0 Then
                                If oDP.IsPairTrader Then
                                    sLongSignal2 = sLongSignal2 & (CUtility.CalculateSpreadValue(oEntryOrder.aoOrderTradePlan(0).fPrice, oEntryOrder.aoOrderTradePlan(1).fPrice, _
                                                                          oDP.PairWeight1(oEntryOrder.nSigEntryRec), oDP.PairWeight2(oEntryOrder.nSigEntryRec), _
                                                                          oDP.SpreadOperation, oEntryOrder.aoOrderTradePlan(0).dPriceFactor, _
                                                                          oEntryOrder.aoOrderTradePlan(1).dPriceFactor, oDP.IsPairTrader)).ToString
                                Else
                                    sLongSignal2 = sLongSignal2 & oEntryOrder.aoOrderTradePlan(0).fPrice.ToString
                                End If
                            Else
                                sLongSignal2 = sLongSignal2 & "0"
                            End If
                            sLongSignal2 = sLongSignal2 & vbCrLf

                        End If
                    End If
                End If

            End If

            ' The exit block builds the same label and value columns as the entry block, in
            ' sShortSignal and sShortSignal2. It also adds either a status line or exit details,
            ' followed by the gain and loss figures.
            If sUniqueID2 <> "" Then
                If Not oExitOrder.aoOrderTradePlan Is Nothing AndAlso oExitOrder.aoOrderTradePlan.Length > 0 Then

                    Dim bIsCashTrade As Boolean = False
                    Dim bDoNotFill As Boolean = False

                    For i = 0 To oExitOrder.aoOrderTradePlan.Length - 1
                        If Not oExitOrder.aoOrderTradePlan(i).oTradeOnSymbolX Is Nothing Then
                            If oExitOrder.aoOrderTradePlan(i).oTradeOnSymbolX.nSymbolType = enuSymbolType.enuCashEq Then
                                bIsCashTrade = True
                                Exit For
                            End If
                        End If
                    Next i
                    ' Cash detection and the do-not-fill rule work the same way as in the entry
                    ' block, applied here to the exit order's legs.
                    If oExitOrder.nEntryExecution = CBlockStops.enumEntryExecution.enuMarketOnOpen OrElse InStr(oExitOrder.aoOrderTradePlan(0).sCondition, COrderUtils.OrderTypeToString(IOrder.enuOrderType.enuMarketClose), CompareMethod.Text) > 0 Then bDoNotFill = True

                    If oExitOrder.bLong = True Then
                        sShortSignal = "LONG SIGNAL: " & vbCrLf
                        sShortSignal2 = oDP.Symbol & vbCrLf

                    Else
                        sShortSignal = "SHORT SIGNAL: " & vbCrLf
                        sShortSignal2 = oDP.Symbol & vbCrLf

                    End If
                    sShortSignal = sShortSignal & "Strategy:" & vbCrLf
                    sShortSignal2 = sShortSignal2 & sUniqueID2 & vbCrLf

                    If oExitOrder.nSigEntryRec <> oExitOrder.nEntryRec Then
                        sShortSignal = sShortSignal & "Signal Date:" & vbCrLf
                        sShortSignal2 = sShortSignal2 & Format$(oDP.Date(oExitOrder.nSigEntryRec), sShortString) & vbCrLf

                    End If
                    sShortSignal = sShortSignal & "Entry Date:" & vbCrLf
                    ' This is reset because the entry block may have set bNotFilled for a
                    ' different order.
                    bNotFilled = False
                    If bDoNotFill Then
                        sShortSignal2 = sShortSignal2 & Format$(oDP.Date(oExitOrder.nSigEntryRec), sShortString) & vbCrLf

                    ElseIf Not oExitOrder.aoOrderTradePlan Is Nothing AndAlso oExitOrder.aoOrderTradePlan.Length > 0 Then
                        If oExitOrder.aoOrderTradePlan(0).dDate = Nothing Then
                            sShortSignal2 = sShortSignal2 & "Not Filled" & vbCrLf
                            bNotFilled = True

                        Else
                            sShortSignal2 = sShortSignal2 & Format$(oExitOrder.aoOrderTradePlan(0).dDate, sShortString) & vbCrLf

                        End If
                    ElseIf oExitOrder.nEntryRec <= 0 Then
                        sShortSignal2 = sShortSignal2 & "Not Filled" & vbCrLf
                        bNotFilled = True
                    Else
                        sShortSignal2 = sShortSignal2 & Format$(oDP.Date(oExitOrder.nEntryRec), sShortString) & vbCrLf
                    End If
                    If Not bNotFilled Then
                        If bIsCashTrade Then
                            sShortSignal = sShortSignal & "Entry Value:" & vbCrLf
                            sShortSignal2 = sShortSignal2 & sDispSym & oExitOrder.fEntryValue & vbCrLf

                        Else
                            sShortSignal = sShortSignal & "Entry Price:" & vbCrLf
                            sShortSignal2 = sShortSignal2 & sDispSym
                            If Not oExitOrder.aoOrderTradePlan Is Nothing AndAlso oExitOrder.aoOrderTradePlan.Length > 0 Then
                                If oDP.IsPairTrader Then
                                    sShortSignal2 = sShortSignal2 & (CUtility.CalculateSpreadValue(oExitOrder.aoOrderTradePlan(0).fPrice, oExitOrder.aoOrderTradePlan(1).fPrice, _
                                                                          oDP.PairWeight1(oExitOrder.nSigEntryRec), oDP.PairWeight2(oExitOrder.nSigEntryRec), _
                                                                          oDP.SpreadOperation, oExitOrder.aoOrderTradePlan(0).dPriceFactor, _
                                                                          oExitOrder.aoOrderTradePlan(1).dPriceFactor, oDP.IsPairTrader)).ToString
                                Else
                                    sShortSignal2 = sShortSignal2 & oExitOrder.aoOrderTradePlan(0).fPrice.ToString
                                End If
                            Else
                                sShortSignal2 = sShortSignal2 & "0"
                            End If
                            sShortSignal2 = sShortSignal2 & vbCrLf

                        End If
                    End If
                    ' A trade is reported as still running only when every bit of SIG_EXIT_MASK is
                    ' set in the flags, not just some of them. Otherwise the block shows the exit
                    ' date (from the last leg), the exit price or value, and the stop that closed
                    ' the trade.
                    If (lVoteStopFlags And modSignals.SIG_EXIT_MASK) = modSignals.SIG_EXIT_MASK Then
                        sShortSignal = sShortSignal & "Status:" & vbCrLf
                        sShortSignal2 = sShortSignal2 & "Currently trading." & vbCrLf

                    Else
                        sShortSignal = sShortSignal & "Exit Date:" & vbCrLf
                        If Not oExitOrder.aoOrderTradePlan Is Nothing AndAlso oExitOrder.aoOrderTradePlan.Length > 0 Then
                            sShortSignal2 = sShortSignal2 & Format$(oExitOrder.aoOrderTradePlan(oExitOrder.aoOrderTradePlan.Length - 1).dDate, sShortString) & vbCrLf

                        Else
                            sShortSignal2 = sShortSignal2 & Format$(oDP.Date(oExitOrder.nExitRec), sShortString) & vbCrLf
                        End If
                        If bIsCashTrade Then
                            sShortSignal = sShortSignal & "Exit Value:" & vbCrLf
                            sShortSignal2 = sShortSignal2 & sDispSym & oExitOrder.fExitValue & vbCrLf

                        Else
                            sShortSignal = sShortSignal & "Exit Price:" & vbCrLf
                            sShortSignal2 = sShortSignal2 & sDispSym
                            If Not oExitOrder.aoOrderTradePlan Is Nothing AndAlso oExitOrder.aoOrderTradePlan.Length > 0 Then
                                If oDP.IsPairTrader Then
                                    ' For a pair trader, the exit spread is built from the last
                                    ' two legs, while the pair weights still come from the signal
                                    ' entry bar.
                                    sShortSignal2 = sShortSignal2 & (CUtility.CalculateSpreadValue(oExitOrder.aoOrderTradePlan(oExitOrder.aoOrderTradePlan.Length - 2).fPrice, oExitOrder.aoOrderTradePlan(oExitOrder.aoOrderTradePlan.Length - 1).fPrice, _
                                                                          oDP.PairWeight1(oExitOrder.nSigEntryRec), oDP.PairWeight2(oExitOrder.nSigEntryRec), _
                                                                          oDP.SpreadOperation, oExitOrder.aoOrderTradePlan(oExitOrder.aoOrderTradePlan.Length - 2).dPriceFactor, _
                                                                          oExitOrder.aoOrderTradePlan(oExitOrder.aoOrderTradePlan.Length - 1).dPriceFactor, oDP.IsPairTrader)).ToString
                                Else
                                    sShortSignal2 = sShortSignal2 & oExitOrder.aoOrderTradePlan(oExitOrder.aoOrderTradePlan.Length - 1).fPrice.ToString
                                End If
                            Else
                                sShortSignal2 = sShortSignal2 & "0"
                            End If
                            sShortSignal2 = sShortSignal2 & vbCrLf

                        End If
                        sShortSignal = sShortSignal & "Stop Name:" & vbCrLf
                        ' The stop name is SigExitName's text for the found flags, trimmed and
                        ' followed by " Stop".
                        sShortSignal2 = sShortSignal2 & Trim(SigExitName(lVoteStopFlags)) & " Stop" & vbCrLf
                    End If
                    ' For an open trade, "Current " is placed in front of the next label, which
                    ' gives "Current Margin:" or "Current Gain:".
                    If (lVoteStopFlags And modSignals.SIG_EXIT_MASK) = modSignals.SIG_EXIT_MASK Then
                        sShortSignal = sShortSignal & "Current "
                    End If
                    If bIsCashTrade Then
                        sShortSignal = sShortSignal & "Margin:" & vbCrLf
                        ' Margin is shown only for cash trades, computed from all legs of the exit
                        ' order's plan.
                        sShortSignal2 = sShortSignal2 & sDispSym & CSng(CTradeStats.Margin(oExitOrder.aoOrderTradePlan, 1, oDP.Symbol, oDP.Country, oDP.Exchange)) & vbCrLf
                    End If
                    Dim fProfitPercent As Single
                    Dim sLine As String
                    ' The first figure leaves out costs. It is shown as an absolute value, and the
                    ' label carries the sign. The second figure includes commission and slippage
                    ' and keeps its sign. For example, -0.0325 and then -0.041 give "Loss:" and
                    ' "3.25% (-4.10% with commission and slippage)".
                    fProfitPercent = COrders.CalculateProfitPercentUnWeighted(oExitOrder, oDP.Symbol, oDP.Country, oDP.Exchange, _
                                                oDP.SymbolType, oDP.ProfitData.PriceFactor, oExitOrder.fMargin, False)
                    sLine = IIf(fProfitPercent >= 0, "Gain:", "Loss:")
                    sShortSignal = sShortSignal & sLine & vbCrLf
                    sShortSignal2 = sShortSignal2 & Format$(Math.Abs(fProfitPercent), "0.00%") & " ("

                    fProfitPercent = COrders.CalculateProfitPercentUnWeighted(oExitOrder, oDP.Symbol, oDP.Country, oDP.Exchange, _
                                            oDP.SymbolType, oDP.ProfitData.PriceFactor, oExitOrder.fMargin, True)
                    sShortSignal2 = sShortSignal2 & Format$(fProfitPercent, "0.00%") & " with commission and slippage)" & vbCrLf

                    ' Weighted figures are added only when LargestInvestment gives different
                    ' results for its two modes on the same legs.
                    If COrders.LargestInvestment(oExitOrder.aoOrderTradePlan, True) <> COrders.LargestInvestment(oExitOrder.aoOrderTradePlan, False) Then
                        fProfitPercent = COrders.CalculateProfitPercent(oExitOrder, oDP.Symbol, oDP.Country, oDP.Exchange, _
                                                oDP.SymbolType, oDP.ProfitData.PriceFactor, oExitOrder.fMargin, False)
                        sShortSignal = sShortSignal & IIf(fProfitPercent >= 0, "Gain (weighted):", "Loss (weighted):")
                        sShortSignal2 = sShortSignal2 & Format$(Math.Abs(fProfitPercent), "0.00%") & " ("

                        fProfitPercent = COrders.CalculateProfitPercent(oExitOrder, oDP.Symbol, oDP.Country, oDP.Exchange, _
                                                oDP.SymbolType, oDP.ProfitData.PriceFactor, oExitOrder.fMargin, True)
                        sShortSignal2 = sShortSignal2 & Format$(fProfitPercent, "0.00%") & " with commission and slippage)"
                    End If


                End If

            End If

            ' Without bShowForm, or when neither an entry nor an exit was found, the function only
            ' returns the ADV.
            If Not sUniqueID = "" Or Not sUniqueID2 = "" Then
                If bShowForm Then

                    ' When both blocks exist, the label text and the value text get the same three
                    ' line breaks between them, which keeps the two columns aligned. When only the
                    ' exit block exists, its strings are used unchanged.
                    If Not sUniqueID = "" And Not sUniqueID2 = "" Then

                        sShortSignal = sLongSignal & vbCrLf & vbCrLf & vbCrLf & sShortSignal
                        sShortSignal2 = sLongSignal2 & vbCrLf & vbCrLf & vbCrLf & sShortSignal2
                    ElseIf Not sUniqueID = "" And sUniqueID2 = "" Then
                        sShortSignal = sLongSignal
                        sShortSignal2 = sLongSignal2
                    ElseIf sUniqueID = "" And Not sUniqueID2 = "" Then
                        sShortSignal = sShortSignal
                        sShortSignal2 = sShortSignal2
                    End If
                    Dim sTitle As String = "Advisor for " & Format$(oDP.Date(lRec), sShortString)
                    ' nSign is set only by the entry block, so an exit-only report passes its
                    ' default value. Either order may be Nothing when the form receives it.
                    Dim advisorForm As New frmVotingAdvisor(sTitle, _
                                    sShortSignal, sShortSignal2, nSign, nADV, _
                                    oEntryOrder, oExitOrder, _
                                    oDP, sDispSym)
                    advisorForm.ShowDialog()
                End If
            End If
            DoAdvisor = nADV

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            ' This runs only when FilterNativeException accepts the exception. The log then gets
            ' the stack trace followed by the sError text. DoAdvisor is never assigned on this
            ' path, so the function returns 0.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function

    ''' <summary>
    ''' For each enabled order, asks the strategy block named by the order's sSource to plot that
    ''' order's span. Orders whose source matches no loaded strategy are skipped.
    ''' </summary>
    Private Sub PlotOrders(ByVal sUniqueID As String, ByVal sName As String, _
                            ByVal oDP As CNSDPBase, _
                            ByVal nPeriodicity As enuPeriodicity, _
                            ByVal nCompression As Short, _
                            ByVal nStartRec As Integer, _
                            ByVal nNumRec As Integer, _
                            ByVal oSymbol As INSSymbol, _
                            ByVal oResult As CVotingResultBase, _
                            ByVal oSignals As CVotingSignalsBase, _
                            ByVal oPlot As CSystemPlotExBase, _
                            ByVal oDisplaySettings As INSDisplaySettings, _
                            ByRef tSettings As TypeAnalyzeSettings)

        Dim aoEnableStrategies() As COrderStrategy
        Dim nNumEnableStrategies As Integer
        Dim i As Integer
        ' PRINT OUT ANY ORDERS/SIGNALS, ETC
        nNumEnableStrategies = oSignals.GetOrders(nPeriodicity, nCompression, aoEnableStrategies)
        If nNumEnableStrategies = 0 Then Exit Sub
        Dim oStrategy As CStrategyBlockBase
        For i = 0 To nNumEnableStrategies - 1
            oStrategy = GetStrategyByUniqueId(aoEnableStrategies(i).sSource)
            If Not oStrategy Is Nothing Then
                ' The count covers the bars from the signal bar through the exit bar, inclusive,
                ' and an open order runs to the last bar. For example, nSigEntryRec 100 with
                ' nExitRec 0 and NumRec 250 plots 249 - 100 + 1 = 150 bars.
                oStrategy.Plot(sUniqueID, sName, oDP, nPeriodicity, nCompression, _
                                    aoEnableStrategies(i).nSigEntryRec, _
                                    IIf(aoEnableStrategies(i).nExitRec = 0, oDP.NumRec - 1, aoEnableStrategies(i).nExitRec) - aoEnableStrategies(i).nSigEntryRec + 1, _
                                    oSymbol, oResult, oSignals, oPlot, oDisplaySettings, _
                                    tSettings)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Collects current stops only when the last enabled order exits on the final bar, meaning its
    ''' trade is still live there. The work is handed to that order's strategy together with the
    ''' strategy's own child signals.
    ''' </summary>
    Private Sub GetActiveStops(ByVal sUniqueID As String, _
                            ByVal oDP As CNSDPBase, _
                            ByVal oSignals As CVotingSignalsBase, _
                            ByVal oResult As CVotingResultBase, _
                            ByRef tSettings As TypeAnalyzeSettings, _
                            ByVal oStopInfo As CStopInfoBase)


        Dim aoEnableStrategies() As COrderStrategy
        Dim nNumEnableStrategies As Integer
        Dim oStrategy As CStrategyBlockBase
        Dim oSignalsTest As CVotingSignalsBase

        nNumEnableStrategies = oSignals.GetOrders(oDP.Periodicity, oDP.Compression, aoEnableStrategies)
        If nNumEnableStrategies = 0 Then Exit Sub
        ' see if last trade is on the last bar!
        If aoEnableStrategies(UBound(aoEnableStrategies)).nExitRec <> oDP.NumRec - 1 Then Exit Sub
        ' With NumRec 500, the last order must have nExitRec 499 to reach this point. The strategy
        ' and its signals are both looked up by ID, and nothing happens if the strategy is not
        ' found.
        oStrategy = GetStrategyByUniqueId(aoEnableStrategies(UBound(aoEnableStrategies)).sSource)
        If Not oStrategy Is Nothing Then
            oSignalsTest = oSignals.GetSignals(oStrategy.UniqueID)
            oStrategy.GetCurrentStops(sUniqueID, oDP, oSignalsTest, oResult, tSettings, oStopInfo)
        End If
    End Sub

    ''' <summary>
    ''' Chooses a chart template in order: the loaded child strategy that produced the order, then
    ''' the strategy named by the signals' own UniqueID, then "".
    ''' </summary>
    Private Function StrategyTemplate(ByVal oSignals As CVotingSignalsBase, ByVal oOrder As COrderStrategy) As String

        If oSignals.NumChildSignals > 0 AndAlso StrategyLoaded(oOrder.sSource) Then
            Return Strategy(oOrder.sSource).ChartTemplate
        End If
        If Not oSignals.UniqueID = "" Then
            Return Strategy(oSignals.UniqueID).ChartTemplate
        End If
        Return ""
    End Function

    ''' <summary>
    ''' The index is a position in mcolPeriods' own ordering. If the filter handles an exception,
    ''' the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property Period(ByVal nIndex As Integer) As CPeriod Implements IStrategyManager.Period
        Get
            Dim sError As String = ""
            Try
                Period = mcolPeriods.GetByIndex(nIndex)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The key is a new CPeriod, so a match depends on mcolPeriods comparing keys by periodicity
    ''' and compression rather than by reference. A timeframe that was never added returns Nothing.
    ''' </summary>
    Public ReadOnly Property Period(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CPeriod Implements IStrategyManager.Period
        Get
            Dim sError As String = ""
            Try
                Dim oPeriod As New CPeriod(nPeriodicity, nCompression)
                If mcolPeriods.ContainsKey(oPeriod) Then
                    Period = mcolPeriods(oPeriod)
                Else
                    Period = Nothing
                End If

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Uses the same value-key lookup as Period, and returns False if the filter handles an
    ''' exception.
    ''' </summary>
    Public Function IsTimeframeEnabled(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean

        Dim sError As String = ""
        Try
            IsTimeframeEnabled = _
            mcolPeriods.ContainsKey(New CPeriod(nPeriodicity, nCompression))
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Function
    ''' <summary>
    ''' Fills two parallel arrays, one entry per registered period, in mcolPeriods' value order,
    ''' growing both arrays by one element per period. When there are no periods, the caller's
    ''' arrays are left exactly as they were passed in.
    ''' </summary>
    Public Sub PCArrays(ByRef anPeriods() As enuPeriodicity, ByRef anCompressions() As Short)

        Dim sError As String = ""
        Dim nCount As Integer
        Dim oPeriod As CPeriod
        Try
            For Each oPeriod In mcolPeriods.Values
                ReDim Preserve anPeriods(nCount)
                ReDim Preserve anCompressions(nCount)
                anPeriods(nCount) = oPeriod.Periodicity
                anCompressions(nCount) = oPeriod.Compression
                nCount = nCount + 1
            Next

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub

    Public Sub ClearPeriods() Implements IStrategyManager.ClearPeriods
        Dim sError As String = ""
        Try
            mcolPeriods.Clear()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub
    ''' <summary>
    ''' Each period is stored as both its own key and its own value, so a lookup with an equal
    ''' CPeriod returns the stored instance.
    ''' </summary>
    Public Sub AddPeriod(ByVal oPeriod As CPeriod) Implements IStrategyManager.AddPeriod
        Dim sError As String = ""
        Try
            mcolPeriods.Add(oPeriod, oPeriod)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns 0 if the filter handles an exception, because the property is left unassigned.
    ''' </summary>
    Public ReadOnly Property NumPeriods() As Integer Implements IStrategyManager.NumPeriods
        Get
            Dim sError As String = ""
            Try
                NumPeriods = mcolPeriods.Count()

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Get
    End Property

End Class
