' Computes, compares and serializes the statistics of a voting signal set, and holds the
' per-system signal tracks behind it. CalcStatistics resets the shared tStats record, fills in the
' backtest and forward bounds and dates, then runs CalcSignalStats and CalcProfitStats.
' CalcSignalStats finds the latest vote at or before a record and the order that covers it, and
' CalcProfitStats fills in the profit figures. tVoteLine, aoOrders, asSources and the two score
' arrays are state that these methods, ConvertOrder, CompareTo and ToBinary all read. TypeTrack
' stores one system's signals and its statistics keyed by date; it can be built from arrays, from
' a signals object or from a binary stream.
Option Strict Off
Option Explicit On

Imports System.Xml
Imports ZenveLor
Imports VelnoMex
Imports ZenveLor.CVotingSignalsBase
Imports ZenveLor.CVoteLineBase
Imports VelnoMex.CStrategyBlockUtilsVoting
Imports VelnoMex.modProfit.TypeProfitStats
Imports VTConsensusMatrixSolver110.CConsensusMatrixSignals
Imports VTGeneticAlgorithmSolver110.CGeneticAlgorithmSignals
Imports VTIndicators110.IndicatorData
Imports VelnoMex.CBarsOrDateRange
Imports VelnoMex.modUtility
Imports VelnoMex.modStats
Imports VelnoMex.modPerformance
Imports VelnoMex.modProfit
Imports VelnoMex.TypeVoteFilter
Imports ZenveLor.TypeVote
Imports ZenveLor.TypeVoteTrack
Imports VelnoMex.COOSMATools
Imports ZenveLor.COrderStrategy
Imports ZenveLor.COTDPBase
Imports ZenveLor.CNSDPBase
Imports VTReportingEngine110.CComputeScores
Imports VTReportingEngine110.CConditions

Partial Public Class CVotingSignals
    Inherits CVotingSignalsBase
    Implements IComparable

    Partial Private Class TypeSignals
        Implements IComparable

        ''' <summary>
        ''' Maps the four records of an order (signal entry, entry, signal exit, exit) from oDPFrom
        ''' to oDPTo. It returns False as soon as one record cannot be converted or has no vote at
        ''' the converted record. Fields are written into oOrderDst step by step, so after a False
        ''' return some of them may already hold converted records.
        ''' </summary>
        Public Function ConvertOrder(ByVal oDPFrom As COTDPBase, ByVal oDPTo As COTDPBase, ByVal bExactMatch As Boolean, ByVal oOrderSrc As COrderStrategy, ByRef oOrderDst As COrderStrategy) As Boolean
            oOrderDst = oOrderSrc
            Dim nRecTo As Integer

            nRecTo = CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, oOrderSrc.nSigEntryRec, bExactMatch, False)
            ' ConvertRecord reports a record with no counterpart as a negative value.
            If nRecTo < 0 Then Return False
            Dim nIndex As Integer

            ' BinarySearch needs anRec sorted ascending. A negative index means no vote sits
            ' exactly on the converted record, and the order is rejected.
            nIndex = Array.BinarySearch(tVoteLine.anRec, nRecTo)
            If nIndex < 0 Then Return False
            ' The signal-mask checks apply only when neither period is calculated; with a
            ' calculated period any vote record is accepted.
            If Not oDPFrom.Period.Calculated And Not oDPTo.Period.Calculated Then
                ' The vote at the signal-entry record must have at least one bit set from either
                ' of these two masks.
                If (tVoteLine.anSig(nIndex) And 7) = 0 And (tVoteLine.anSig(nIndex) And 14336) = 0 Then Return False
            End If
            oOrderDst.nSigEntryRec = nRecTo
            oOrderDst.dSigEntryDate = oDPTo.Date(nRecTo)

            ' The entry is converted separately only when it differs from the signal entry.
            ' Otherwise nRecTo still holds the converted signal-entry record, and the assignment
            ' below reuses it.
            If Not oOrderSrc.nEntryRec = oOrderSrc.nSigEntryRec Then
                nRecTo = CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, oOrderSrc.nEntryRec, bExactMatch, False)
                If nRecTo < 0 Then Return False
                nIndex = Array.BinarySearch(tVoteLine.anRec, nRecTo)
                If nIndex < 0 Then Return False
                If Not oDPFrom.Period.Calculated And Not oDPTo.Period.Calculated Then
                    ' The entry vote is checked against its own mask, not the signal-entry masks.
                    If (tVoteLine.anSig(nIndex) And 196608) = 0 Then Return False
                End If
            End If
            oOrderDst.nEntryRec = nRecTo

            ' The signal exit follows the same convert, search and mask pattern, with the exit
            ' mask or the shared second mask.
            nRecTo = CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, oOrderSrc.nSigExitRec, bExactMatch, False)
            If nRecTo < 0 Then Return False
            nIndex = Array.BinarySearch(tVoteLine.anRec, nRecTo)
            If nIndex < 0 Then Return False
            If Not oDPFrom.Period.Calculated And Not oDPTo.Period.Calculated Then
                If (tVoteLine.anSig(nIndex) And 496) = 0 And (tVoteLine.anSig(nIndex) And 14336) = 0 Then Return False
            End If
            oOrderDst.nSigExitRec = nRecTo
            oOrderDst.dSigExitDate = oDPTo.Date(nRecTo)

            ' As with the entry, an exit equal to the signal exit reuses the converted signal-exit
            ' record.
            If Not oOrderSrc.nExitRec = oOrderSrc.nSigExitRec Then
                nRecTo = CStrategyBlockUtils.ConvertRecord(oDPFrom, oDPTo, oOrderSrc.nExitRec, bExactMatch, False)
                If nRecTo < 0 Then Return False
                nIndex = Array.BinarySearch(tVoteLine.anRec, nRecTo)
                If nIndex < 0 Then Return False
                If Not oDPFrom.Period.Calculated And Not oDPTo.Period.Calculated Then
                    If (tVoteLine.anSig(nIndex) And 786432) = 0 Then Return False
                End If
            End If
            oOrderDst.nExitRec = nRecTo
            Return True
        End Function

        ''' <summary>
        ''' Lets the vote line fill anSig for the range. A zero result clears both score outputs and
        ''' returns 0. Otherwise it returns the record just past the range: start 100 with 50
        ''' records gives 150. The score arrays are copied whole, not cut to the range, and an
        ''' output is left untouched when its field is Nothing.
        ''' </summary>
        Public Function GetSignalsRange(ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByRef anSig() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer
            If tVoteLine.GetSignalsRange(nStartRec, nNumRec, anSig) = 0 Then
                anLongScore = Nothing
                anShortScore = Nothing
                Return 0
            End If

            If Not Me.anLongScore Is Nothing Then
                ReDim anLongScore(Me.anLongScore.Length - 1)
                Me.anLongScore.CopyTo(anLongScore, 0)
            End If
            If Not Me.anShortScore Is Nothing Then
                ReDim anShortScore(Me.anShortScore.Length - 1)
                Me.anShortScore.CopyTo(anShortScore, 0)
            End If
            Return nStartRec + nNumRec
        End Function

        ''' <summary>
        ''' Caps the source count at the vote line's signal count, so 12 names with 10 signals
        ''' copies only 10. asSources is always sized to nNumSignals, so CalcSignalStats can index
        ''' it by vote number when that number is below nNumSources.
        ''' </summary>
        Public Sub SetSignalsSource(ByVal asSource() As String, ByVal nNumSignalsSource As Integer)
            If nNumSignalsSource > tVoteLine.nNumSignals Then nNumSignalsSource = tVoteLine.nNumSignals

            ReDim asSources(tVoteLine.nNumSignals - 1)

            nNumSources = nNumSignalsSource
            Array.Copy(asSource, asSources, nNumSignalsSource)
        End Sub

        ''' <summary>
        ''' Rebuilds tStats from a default TSTATS. Only nAdvCutoff is carried over from the previous
        ''' record; every other field restarts at its default.
        ''' </summary>
        Public Sub CalcStatistics(ByVal oDP As COTDPBase, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nRec As Integer, ByVal nBegBT As Integer, ByVal nLenBT As Integer, ByVal nBegFT As Integer, ByVal nLenFT As Integer, ByVal bAllStrategies As Boolean, ByVal tAnalyzeSettings As TypeAnalyzeSettings)
            Dim tNewStats As TSTATS
            Dim nVoteNdx As Integer

            With tNewStats
                .nAdvCutoff = tStats.nAdvCutoff
            End With
            tStats = tNewStats

            tStats.StatsRec = nRec
            tStats.BTBegin = nBegBT
            tStats.BTLength = nLenBT
            'Forward period
            tStats.FTBegin = nBegFT
            tStats.FTLength = nLenFT
            ' This is the same sig reset that CalcSignalStats performs before it looks for a vote.
            tStats.sig = 8

            'Set the strategy name to an empty string
            tStats.sStrategy = ""

            'Set begin bt date
            tStats.dBTBeginDate = Nothing
            ' The begin and end dates are clamped to the first or last bar. For example, NumRec
            ' 500, nBegBT 450 and nLenBT 100 give end index 549, which is clamped to the date of
            ' record 499. Both dates stay Nothing when nLenBT is zero or less, or when there are
            ' no bars.
            tStats.dBTEndDate = Nothing
            If Not oDP Is Nothing Then
                If nLenBT > 0 And oDP.NumRec > 0 Then
                    If nBegBT >= 0 And nBegBT < oDP.NumRec Then
                        tStats.dBTBeginDate = oDP.Date(nBegBT)
                    ElseIf nBegBT < 0 Then
                        tStats.dBTBeginDate = oDP.Date(0)
                    ElseIf nBegBT >= oDP.NumRec Then
                        tStats.dBTBeginDate = oDP.Date(oDP.NumRec - 1)
                    End If
                    If nBegBT + nLenBT - 1 >= 0 And nBegBT + nLenBT - 1 < oDP.NumRec Then
                        tStats.dBTEndDate = oDP.Date(nBegBT + nLenBT - 1)
                    ElseIf nBegBT + nLenBT - 1 < 0 Then
                        tStats.dBTEndDate = oDP.Date(0)
                    ElseIf nBegBT + nLenBT - 1 >= oDP.NumRec Then
                        tStats.dBTEndDate = oDP.Date(oDP.NumRec - 1)
                    End If
                End If
                ' A record outside the data keeps only the bounds and dates, with no ATR, signal
                ' or profit statistics. When oDP is Nothing, nRec is not range-checked here.
                If nRec < 0 Or nRec >= oDP.NumRec Then
                    Exit Sub
                End If

                tStats.fATR = oDP.ATR(nRec)

            End If

            'Find all votes before the specified record for this time range
            If tVoteLine.nNumSignals = 0 Then Exit Sub

            ' Scans backwards for the last vote at or before nRec. The index itself is not used;
            ' the scan only decides whether any such vote exists. When every vote lies after nRec,
            ' the loop ends at -1.
            For nVoteNdx = tVoteLine.nNumSignals - 1 To 0 Step -1
                If tVoteLine.anRec(nVoteNdx) <= nRec Then Exit For
            Next
            If nVoteNdx < 0 Then Exit Sub

            ' tStats is passed ByRef, so the signal fields land in the same record that
            ' CalcProfitStats then completes.
            CalcSignalStats(oDP, nRec, bAllStrategies, tStats)

            CalcProfitStats(oDP, nNumBarsPerYear, oSymbol, oProfitData, nBegBT, nLenBT, nBegFT, nLenFT, tAnalyzeSettings)
        End Sub

        ''' <summary>
        ''' Fills the signal fields of tStats for nRec. A negative nRec stands for the last vote
        ''' record. When a single strategy is requested, the fulcrum direction is set only if nRec
        ''' lies inside its order's fulcrum window and before that order's signal entry, or the
        ''' signal entry is 0.
        ''' </summary>
        Public Sub CalcSignalStats(ByVal oDP As COTDPBase, ByVal nRec As Integer, ByVal bAllStrategies As Boolean, ByRef tStats As TSTATS)
            Dim nFoundIndex As Integer
            Dim nVote As Integer
            Dim nOrderIndex As Integer
            Dim bFullScore As Boolean
            Dim bGradualScore As Boolean
            Dim bIndexFound As Boolean
            Dim fAdv As Single

            tStats.sig = 8

            'Set the strategy name to an empty string
            tStats.sStrategy = ""

            If nRec < 0 Then
                If tVoteLine.nNumSignals > 0 Then nRec = tVoteLine.anRec(tVoteLine.nNumSignals - 1)
            End If

            If Not bAllStrategies Then
                If Not aoOrders Is Nothing Then
                    ' The fulcrum lookup runs only when there are vote records and the first one
                    ' is above record 0.
                    If tVoteLine.anRec.Length > 0 AndAlso tVoteLine.anRec(0) > 0 Then
                        nOrderIndex = FindOrder(nRec)
                        If nOrderIndex >= 0 Then
                            If nRec >= aoOrders(nOrderIndex).nFulcrumRec AndAlso nRec <= aoOrders(nOrderIndex).nFulcrumEndRec Then
                                If aoOrders(nOrderIndex).nSigEntryRec = 0 OrElse nRec < aoOrders(nOrderIndex).nSigEntryRec Then
                                    tStats.Fulcrum = aoOrders(nOrderIndex).nFulcrumDirection
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            'Find all votes before the specified record for this time range
            If tVoteLine.nNumSignals = 0 Then Exit Sub

            If Not oDP Is Nothing Then
                If nRec < 0 Or nRec >= oDP.NumRec Then
                    Exit Sub
                End If
            End If
            ' Finds the last vote at or before nRec; without one, no signal statistics are
            ' produced.
            For nVote = tVoteLine.nNumSignals - 1 To 0 Step -1
                If tVoteLine.anRec(nVote) <= nRec Then Exit For
            Next
            If nVote < 0 Then Exit Sub

            ' The order is looked up by the record of the found vote, which can be earlier than
            ' nRec.
            nOrderIndex = FindOrder(tVoteLine.anRec(nVote))

            ' Full-score handling applies only in real or auto mode and only to non-mechanical
            ' orders. bFullScore is True when the order is the last one or the next order's signal
            ' entry is at or after nRec. For example, a next entry at 210 with nRec 205 gives
            ' True.
            If goGlobals.Mode = enuMode.REAL_MODE Or goGlobals.Mode = enuMode.AUTO_MODE Then
                If nOrderIndex >= 0 Then
                    If aoOrders(nOrderIndex).bMechanical = False Then
                        If nOrderIndex = nNumOrders - 1 Then
                            bFullScore = True
                        Else
                            bFullScore = (aoOrders(nOrderIndex + 1).nSigEntryRec >= nRec)
                        End If
                        If bFullScore AndAlso Not oDP Is Nothing Then
                            Dim nSigExitRec As Integer
                            ' Full score is dropped once the pivot found for nRec's date lies at
                            ' or after the order's signal exit. The pivot is a peak for longs and
                            ' a valley for shorts.
                            nSigExitRec = oDP.GetPivotPointForDate(oDP.Date(nRec), IIf(aoOrders(nOrderIndex).bLong, enuPivotPointType.enuPeak, enuPivotPointType.enuValley))
                            If nSigExitRec >= aoOrders(nOrderIndex).nSigExitRec Then
                                bFullScore = False
                            End If
                        End If
                        If bFullScore Then
                            ' Walks back from the found vote to the latest vote in this order
                            ' whose signal word shares a bit with the mask. Reaching a vote before
                            ' the order's signal entry, or running out of votes, leaves nVote at
                            ' -1 and no statistics are written.
                            For nVote = nVote To 0 Step -1
                                'Find the previous vote between signal entry and Trade Signal
                                If tVoteLine.anRec(nVote) < aoOrders(nOrderIndex).nSigEntryRec Then
                                    nVote = -1
                                    Exit For
                                End If
                                If (tVoteLine.anSig(nVote) And 247303L) <> 0 Then
                                    Exit For
                                End If
                            Next
                            If nVote < 0 Then Exit Sub
                        End If
                    End If
                End If
            End If

            If nOrderIndex >= 0 Then
                ' Without a covering order, a fresh COrderStrategy is passed so that the vote line
                ' still receives an order object.
                tVoteLine.CalcSignalStats(nRec, nVote, bAllStrategies, bFullScore, aoOrders(nOrderIndex), tStats)
            Else
                tVoteLine.CalcSignalStats(nRec, nVote, bAllStrategies, bFullScore, New COrderStrategy, tStats)
            End If
            If Not oDP Is Nothing Then tStats.dSignalDate = oDP.Date(nRec)

            ' The cutoff is saved before adv and cutoff are cleared. Both are restored only when
            ' an order was found, so without one they both end at 0.
            fAdv = tStats.nAdvCutoff
            tStats.adv = 0
            tStats.nAdvCutoff = 0
            If nOrderIndex >= 0 Then
                tStats.adv = aoOrders(nOrderIndex).nADV
                ' The source name comes from asSources by vote index when SetSignalsSource
                ' supplied enough names; otherwise the order's own source is used.
                If nNumSources > 0 AndAlso nVote < nNumSources Then
                    tStats.sStrategy = asSources(nVote)
                Else
                    tStats.sStrategy = aoOrders(nOrderIndex).sSource
                End If
                tStats.nAdvCutoff = fAdv
            End If

        End Sub

        ''' <summary>
        ''' Scans orders from newest to oldest. It returns the first order whose
        ''' signal-entry-to-exit span contains nRec, or whose fulcrum window contains it when
        ''' nFulcrumRec is above 0. Overlapping orders resolve to the higher index, and -1 means no
        ''' order covers the record.
        ''' </summary>
        Private Function FindOrder(ByVal nRec As Integer) As Integer
            Dim nOrderIndex As Integer

            For nOrderIndex = nNumOrders - 1 To 0 Step -1
                If nRec >= aoOrders(nOrderIndex).nSigEntryRec AndAlso nRec <= aoOrders(nOrderIndex).nExitRec Then
                    Return nOrderIndex
                ElseIf aoOrders(nOrderIndex).nFulcrumRec > 0 AndAlso nRec >= aoOrders(nOrderIndex).nFulcrumRec AndAlso nRec <= aoOrders(nOrderIndex).nFulcrumEndRec Then
                    Return nOrderIndex
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Matches an order only when all four of its records are equal to the given order's
        ''' records; -1 when none matches.
        ''' </summary>
        Private Function FindOrder(ByVal oOrder As COrderStrategy) As Integer
            Dim nOrderIndex As Integer

            For nOrderIndex = nNumOrders - 1 To 0 Step -1
                If aoOrders(nOrderIndex).nSigEntryRec = oOrder.nSigEntryRec AndAlso aoOrders(nOrderIndex).nEntryRec = oOrder.nEntryRec AndAlso aoOrders(nOrderIndex).nSigExitRec = oOrder.nSigExitRec AndAlso aoOrders(nOrderIndex).nExitRec = oOrder.nExitRec Then
                    Return nOrderIndex
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Has two paths. With orders, a COrders report is built from them and its backtest (True)
        ''' and forward (False) aggregates are read for both trade directions. Without orders, the
        ''' vote line computes the profit of each range directly.
        ''' </summary>
        Private Sub CalcProfitStats(ByVal oDP As COTDPBase, ByVal nNumBarsPerYear As Integer, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal nBegBT As Integer, ByVal nLenBT As Integer, ByVal nBegFT As Integer, ByVal nLenFT As Integer, ByVal tAnalyzeSettings As TypeAnalyzeSettings)
            Dim tBT As TypeProfitStats, tFT As TypeProfitStats

            If nNumOrders > 0 Then
                Dim oOrders As VTReportingEngine110.COrders
                Dim oOrderData As VTReportingEngine110.COrderData

                oOrders = New VTReportingEngine110.COrders
                tStats.BarsPerYear = nNumBarsPerYear
                ' Without data, ConvertOrders gets the symbol identity, the profit source and the
                ' range bounds; with data it gets only oDP.
                If oDP Is Nothing Then
                    oOrderData = oOrders.ConvertOrders(oDP, oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType, oProfitData, nBegBT, nLenBT, nBegFT, nLenFT, aoOrders, tStats, tAnalyzeSettings)
                Else
                    oOrderData = oOrders.ConvertOrders(oDP, aoOrders, tStats, tAnalyzeSettings)
                End If
                oOrders.AddOrderData(oOrderData)

                tStats.bthr = oOrders.AverageHitRate("", True, enuTradeTypes.enuBoth)
                tStats.btapr = oOrders.AverageAPR("", True, enuTradeTypes.enuBoth)
                tStats.btnp = oOrders.AverageNetProfitPctSymbol("", True, enuTradeTypes.enuBoth)
                tStats.fBTAvgPerTrade = oOrders.AverageNetProfitPct("", True, enuTradeTypes.enuBoth)
                tStats.btnl = oOrders.NumberofTrades("", True, enuTradeTypes.enuLongs)
                tStats.btns = oOrders.NumberofTrades("", True, enuTradeTypes.enuShorts)
                tStats.btnt = tStats.btnl + tStats.btns
                tStats.btpl = oOrders.ProfitableTrades("", True, enuTradeTypes.enuLongs)
                tStats.btps = oOrders.ProfitableTrades("", True, enuTradeTypes.enuShorts)
                tStats.btpt = tStats.btpl + tStats.btps
                ' The significance rating is derived from the total and profitable trade counts
                ' just summed.
                tStats.btsr = SignificanceRating(tStats.btnt, tStats.btpt)
                tStats.bttdays = oOrders.NumberOfBarsInTrade("", True, enuTradeTypes.enuBoth)
                Dim fSD As Single
                fSD = oOrders.StandardDeviation("", True, enuTradeTypes.enuBoth)
                If fSD <> 0 Then
                    ' The z-score is the average per trade divided by its standard deviation,
                    ' times the square root of the trade count. For example, average 2, deviation
                    ' 4 and 16 trades give 2. With zero deviation it stays at the 0 set by the
                    ' reset in CalcStatistics.
                    tStats.btzs = tStats.fBTAvgPerTrade / fSD * Math.Sqrt(tStats.btnt)
                End If

                tStats.fthr = oOrders.AverageHitRate("", False, enuTradeTypes.enuBoth)
                tStats.ftapr = oOrders.AverageAPR("", False, enuTradeTypes.enuBoth)
                tStats.ftnp = oOrders.AverageNetProfitPctSymbol("", False, enuTradeTypes.enuBoth)
                tStats.fFTAvgPerTrade = oOrders.AverageNetProfitPct("", False, enuTradeTypes.enuBoth)
                tStats.ftnl = oOrders.NumberofTrades("", False, enuTradeTypes.enuLongs)
                tStats.ftns = oOrders.NumberofTrades("", False, enuTradeTypes.enuShorts)
                tStats.ftnt = tStats.ftnl + tStats.ftns
                tStats.ftpl = oOrders.ProfitableTrades("", False, enuTradeTypes.enuLongs)
                tStats.ftps = oOrders.ProfitableTrades("", False, enuTradeTypes.enuShorts)
                tStats.ftpt = tStats.ftpl + tStats.ftps
                tStats.ftsr = SignificanceRating(tStats.ftnt, tStats.ftpt)
                tStats.fttdays = oOrders.NumberOfBarsInTrade("", False, enuTradeTypes.enuBoth)
                fSD = oOrders.StandardDeviation("", False, enuTradeTypes.enuBoth)
                If fSD <> 0 Then
                    tStats.ftzs = tStats.fFTAvgPerTrade / fSD * Math.Sqrt(tStats.ftnt)
                End If

                ' The finished statistics are handed to the order data before the report is
                ' disposed.
                oOrderData.SetBTStats(tStats)
                oOrders.Dispose()
            Else
                ' The same vote line routine is run once for the backtest range and once for the
                ' forward range.
                tVoteLine.CalcProfitInRange(oDP, nNumBarsPerYear, oSymbol, oProfitData, nBegBT, nLenBT, tBT)
                tVoteLine.CalcProfitInRange(oDP, nNumBarsPerYear, oSymbol, oProfitData, nBegFT, nLenFT, tFT)

                tStats.bthr = tBT.nHitRate
                tStats.btsr = tBT.fSignificanceRating
                tStats.btapr = tBT.fAPR
                tStats.btnp = tBT.fTotalNet
                tStats.fBTAvgPerTrade = tBT.fAvgPerTrade
                tStats.btnl = tBT.nNumLongs
                tStats.btns = tBT.nNumShorts
                tStats.btnt = tBT.nNumLongs + tBT.nNumShorts
                tStats.btpl = tBT.nNumProfLongs
                tStats.btps = tBT.nNumProfShorts
                tStats.btpt = tBT.nNumProfLongs + tBT.nNumProfShorts
                tStats.bttdays = tBT.nDaysInTrade

                tStats.fthr = tFT.nHitRate
                tStats.ftsr = tFT.fSignificanceRating
                tStats.ftapr = tFT.fAPR
                tStats.ftnp = tFT.fTotalNet
                tStats.fFTAvgPerTrade = tFT.fAvgPerTrade
                tStats.ftnl = tFT.nNumLongs
                tStats.ftns = tFT.nNumShorts
                tStats.ftnt = tFT.nNumLongs + tFT.nNumShorts
                tStats.ftpl = tFT.nNumProfLongs
                tStats.ftps = tFT.nNumProfShorts
                tStats.ftpt = tFT.nNumProfLongs + tFT.nNumProfShorts
                tStats.fttdays = tFT.nDaysInTrade
                ' On this path BarsPerYear is taken from the data's trade period, replacing
                ' nNumBarsPerYear.
                tStats.BarsPerYear = oDP.TradePeriodPC.NumBarsPerYear
            End If

        End Sub

        ''' <summary>
        ''' Nothing sorts before any instance, and any other type throws. Keys are compared in
        ''' priority order: periodicity, compression, track count and tracks, voted filter, filter
        ''' count and filters, vote line, then scores. The track and filter loops can use this
        ''' side's counts because the counts have already compared equal.
        ''' </summary>
        Public Function CompareTo(ByVal oObj As Object) As Integer Implements IComparable.CompareTo
            Dim nCompare As Integer
            Dim i As Integer
            Dim oSignals As TypeSignals

            If oObj Is Nothing Then Return 1

            If Not TypeOf oObj Is TypeSignals Then Throw New ArgumentException("Invalid object type (!=TypeSignals).", oObj.ToString)

            oSignals = oObj

            nCompare = nPeriodicity.CompareTo(oSignals.nPeriodicity)
            If nCompare <> 0 Then Return nCompare

            nCompare = nCompression.CompareTo(oSignals.nCompression)
            If nCompare <> 0 Then Return nCompare

            nCompare = nNumTracks.CompareTo(oSignals.nNumTracks)
            If nCompare <> 0 Then Return nCompare

            For i = 0 To nNumTracks - 1
                nCompare = atTracks(i).CompareTo(oSignals.atTracks(i))
                If nCompare <> 0 Then Return nCompare
            Next

            nCompare = tVotedFilter.CompareTo(oSignals.tVotedFilter)
            If nCompare <> 0 Then Return nCompare

            nCompare = nNumFilters.CompareTo(oSignals.nNumFilters)
            If nCompare <> 0 Then Return nCompare

            For i = 0 To nNumFilters - 1
                nCompare = atFilters(i).CompareTo(oSignals.atFilters(i))
                If nCompare <> 0 Then Return nCompare
            Next

            nCompare = tVoteLine.CompareTo(oSignals.tVoteLine)
            If nCompare <> 0 Then Return nCompare

            ' Scores are compared only when both sides have both arrays. The long length is
            ' compared first, then the short length, then each long element and each short
            ' element.
            If Not (anLongScore Is Nothing Or anShortScore Is Nothing) And Not (oSignals.anLongScore Is Nothing Or oSignals.anShortScore Is Nothing) Then
                nCompare = anLongScore.GetLength(0).CompareTo(oSignals.anLongScore.GetLength(0))
                If nCompare <> 0 Then Return nCompare
                nCompare = anShortScore.GetLength(0).CompareTo(oSignals.anShortScore.GetLength(0))
                If nCompare <> 0 Then Return nCompare

                For i = 0 To anLongScore.GetLength(0) - 1
                    nCompare = anLongScore(i).CompareTo(oSignals.anLongScore(i))
                    If nCompare <> 0 Then Return nCompare
                Next
                For i = 0 To anShortScore.GetLength(0) - 1
                    nCompare = anShortScore(i).CompareTo(oSignals.anShortScore(i))
                    If nCompare <> 0 Then Return nCompare
                Next

            Else
                ' When both sides lack a score array they compare equal. Otherwise this side sorts
                ' after the other when the other lacks a score array, and before it otherwise.
                If (oSignals.anLongScore Is Nothing Or oSignals.anShortScore Is Nothing) And (anLongScore Is Nothing Or anShortScore Is Nothing) Then Return 0
                If oSignals.anLongScore Is Nothing Or oSignals.anShortScore Is Nothing Then Return 1
                Return -1
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Always writes the header of periodicity (as Short), compression, sig, stats record and
        ''' the backtest and forward bounds. The sections follow in a fixed order: vote line with
        ''' sources, orders and optional tracks; voted filter with optional filter tracks; then
        ''' scores. System tracks are written only together with the vote line, and filter tracks
        ''' only with the voted filter, so a reader must use the same flags.
        ''' </summary>
        Public Sub ToBinary(ByVal oBin As System.IO.BinaryWriter, ByVal oDP As CNSDPBase, ByVal bVoteLine As Boolean, ByVal bSystemTracks As Boolean, ByVal bVotedFilter As Boolean, ByVal bFilterTracks As Boolean, ByVal bScores As Boolean, ByVal oConditionsMgr As CConditionManager)
            Dim i As Integer

            oBin.Write(CShort(nPeriodicity))
            oBin.Write(nCompression)
            oBin.Write(tStats.sig)
            oBin.Write(tStats.StatsRec)
            oBin.Write(tStats.BTBegin)
            oBin.Write(tStats.BTLength)
            oBin.Write(tStats.FTBegin)
            oBin.Write(tStats.FTLength)

            If bVoteLine Then

                tVoteLine.ToBinary(oBin)

                oBin.Write(nNumSources)
                For i = 0 To nNumSources - 1
                    VTDataStoreAPI110.CResultsMgr.StringToBinary(asSources(i), oBin)
                Next

                oBin.Write(nNumOrders)
                For i = 0 To nNumOrders - 1
                    ' Each order's highest high and lowest low are recomputed from oDP before the
                    ' order is written, so serializing changes the orders.
                    aoOrders(i).fHighestHigh = VTReportingEngine110.COrders.HighestHigh(aoOrders(i), oDP)
                    aoOrders(i).fLowestLow = VTReportingEngine110.COrders.LowestLow(aoOrders(i), oDP)

                    aoOrders(i).ToBinary(oBin, oConditionsMgr)
                Next

                If bSystemTracks Then
                    oBin.Write(nNumTracks)
                    For i = 0 To nNumTracks - 1
                        atTracks(i).ToBinary(oBin)
                    Next
                End If
            End If

            If bVotedFilter Then

                tVotedFilter.ToBinary(oBin)

                If bFilterTracks Then

                    oBin.Write(nNumFilters)
                    For i = 0 To nNumFilters - 1
                        atFilters(i).ToBinary(oBin)
                    Next
                End If
            End If

            If bScores Then
                ' Each score array is written as its length followed by its Short elements.
                oBin.Write(anLongScore.Length)
                For i = 0 To anLongScore.Length - 1
                    oBin.Write(anLongScore(i))
                Next
                oBin.Write(anShortScore.Length)
                For i = 0 To anShortScore.Length - 1
                    oBin.Write(anShortScore(i))
                Next
            End If
        End Sub

        ''' <summary>
        ''' Maps a record by its date. It takes the date at nRec in adOriginalDates and
        ''' binary-searches adActualDates, which must be sorted, for that exact date. For example,
        ''' an original date at record 3 found at index 5 returns 5. It returns -1 when nRec is out
        ''' of range or the date is absent.
        ''' </summary>
        Public Shared Function ConvertDPRecord(ByVal nRec As Integer, ByVal adOriginalDates() As Date, ByVal adActualDates() As Date) As Integer
            Dim nOffset As Integer

            If nRec >= 0 And nRec < adOriginalDates.Length Then
                nOffset = Array.BinarySearch(adActualDates, adOriginalDates(nRec))
                If nOffset >= 0 Then
                    If nOffset >= 0 And nOffset < adActualDates.Length Then
                        Return nOffset
                    Else
                        Return -1
                    End If
                Else
                    Return -1
                End If
            Else
                Return -1
            End If
        End Function

    End Class

    Partial Friend Structure TypeTrack
        Implements IComparable

        Public sSystem As String
        Public bPassed As Boolean
        Public bForced As Boolean
        Public nPeriodicity As enuPeriodicity
        Public nCompression As Short
        ''' <summary>
        ''' Every constructor shown sets the data periodicity and compression equal to the track's
        ''' own.
        ''' </summary>
        Public nDataPeriodicity As enuPeriodicity
        Public nDataCompression As Short
        Public nColor As Integer
        Public nNumSignals As Integer
        Public anSig() As Integer
        Public anRec() As Integer
        Public tStats As TypeSysStats
        ''' <summary>
        ''' Holds statistics keyed by backtest end date. CopyTo rebuilds the keys from each entry's
        ''' dBTEndDate.
        ''' </summary>
        Public colDynamicStats As Dictionary(Of DateTime, TypeSysStats)

        ''' <summary>
        ''' Sets the identity, makes the data period equal to the track period and creates an empty
        ''' statistics dictionary, then leaves the signals, pass flags and colour to the
        ''' record-array form of Update.
        ''' </summary>
        Public Sub New(ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumSignals As Integer, ByVal anSig() As Integer, ByVal anRec() As Integer, ByVal nColor As Integer)
            Me.sSystem = sSystem
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            nDataPeriodicity = nPeriodicity
            nDataCompression = nCompression
            colDynamicStats = New Dictionary(Of Date, TypeSysStats)

            Update(bPassed, bForced, nNumSignals, anSig, anRec, nColor)
        End Sub

        ''' <summary>
        ''' Same as the previous constructor, but the signals are given as a start record and a
        ''' record count for the range form of Update.
        ''' </summary>
        Public Sub New(ByVal sSystem As String, ByVal bPassed As Boolean, ByVal bForced As Boolean, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal anSig() As Integer, ByVal nColor As Integer)
            Me.sSystem = sSystem
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            nDataPeriodicity = nPeriodicity
            nDataCompression = nCompression
            colDynamicStats = New Dictionary(Of Date, TypeSysStats)

            Update(bPassed, bForced, nStartRec, nNumRec, anSig, nColor)
        End Sub

        ''' <summary>
        ''' Loads the track at nIndex for the period through TrackSignals, then its statistics at
        ''' dBTEndDate. Those statistics also become the dictionary's only entry, keyed by
        ''' dBTEndDate.
        ''' </summary>
        Public Sub New(ByVal oSignals As CVotingSignalsBase, ByVal nIndex As Integer, ByVal dBTEndDate As Date, ByVal oPeriod As CPeriod)
            Dim anRec() As Integer
            Dim anSig() As Integer
            Dim nNumSignals As Integer
            Dim bForced As Boolean
            Dim bPassed As Boolean
            Dim nColor As Integer
            Dim nCompression As Short
            Dim nPeriodicity As enuPeriodicity
            Dim sSysID As String

            nNumSignals = oSignals.TrackSignals(oPeriod.Periodicity, oPeriod.Compression, nIndex, sSysID, bPassed, bForced, nPeriodicity, nCompression, anSig, anRec, nColor)

            oSignals.TrackStatistics(nPeriodicity, nCompression, nIndex, dBTEndDate, tStats)
            colDynamicStats = New Dictionary(Of Date, TypeSysStats)
            colDynamicStats.Add(dBTEndDate, tStats)

            Me.sSystem = sSysID
            Me.nPeriodicity = nPeriodicity
            Me.nCompression = nCompression
            nDataPeriodicity = nPeriodicity
            nDataCompression = nCompression
            Me.bPassed = bPassed
            Me.bForced = bForced
            Me.nNumSignals = nNumSignals
            Me.anSig = anSig
            Me.anRec = anRec
            Me.nColor = nColor
        End Sub

        ''' <summary>
        ''' Builds the voted track from VotedSignals and names it by the signals' UniqueID. It is
        ''' neither passed nor forced and uses colour 0. The Short scores are widened into the
        ''' caller's Integer arrays, which are resized to match.
        ''' </summary>
        Public Sub New(ByVal oSignals As CVotingSignalsBase, ByVal oPeriod As CPeriod, ByRef anLongScore() As Integer, ByRef anShortScore() As Integer)
            Dim anRec() As Integer
            Dim anSig() As Integer
            Dim nNumSignals As Integer
            Dim anScoreLong() As Short, anScoreShort() As Short

            nNumSignals = oSignals.VotedSignals(oPeriod.Periodicity, oPeriod.Compression, anSig, anRec, anScoreLong, anScoreShort)
            colDynamicStats = New Dictionary(Of Date, TypeSysStats)
            sSystem = oSignals.UniqueID
            nPeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
            nDataPeriodicity = oPeriod.Periodicity
            nDataCompression = oPeriod.Compression
            bPassed = False
            bForced = False
            Me.nNumSignals = nNumSignals
            Me.anSig = anSig
            Me.anRec = anRec
            ReDim anLongScore(anScoreLong.GetLength(0) - 1)
            anScoreLong.CopyTo(anLongScore, 0)
            ReDim anShortScore(anScoreShort.GetLength(0) - 1)
            anScoreShort.CopyTo(anShortScore, 0)
            nColor = 0
        End Sub

        ''' <summary>
        ''' All fields, including the record mapping through the two date arrays, are left to
        ''' FromBinary.
        ''' </summary>
        Public Sub New(ByVal oBinReader As System.IO.BinaryReader, ByVal adOriginalDates() As Date, ByVal adActualDates() As Date)
            FromBinary(oBinReader, adOriginalDates, adActualDates)
        End Sub

        ''' <summary>
        ''' Copies into tTrack with a new statistics dictionary and new signal arrays sized to
        ''' nNumSignals. The source arrays must hold no more than nNumSignals elements or CopyTo
        ''' throws, and two statistics entries with the same dBTEndDate make Add throw.
        ''' </summary>
        Public Sub CopyTo(ByRef tTrack As TypeTrack)
            tTrack.sSystem = sSystem
            tTrack.bPassed = bPassed
            tTrack.bForced = bForced
            tTrack.nPeriodicity = nPeriodicity
            tTrack.nCompression = nCompression
            tTrack.nDataPeriodicity = nDataPeriodicity
            tTrack.nDataCompression = nDataCompression
            tTrack.nColor = nColor
            tTrack.nNumSignals = nNumSignals
            tTrack.tStats = tStats
            tTrack.colDynamicStats = New Dictionary(Of DateTime, TypeSysStats)(colDynamicStats.Count)
            For Each tStats As TypeSysStats In colDynamicStats.Values
                tTrack.colDynamicStats.Add(tStats.dBTEndDate, tStats)
            Next
            ReDim tTrack.anSig(tTrack.nNumSignals - 1)
            anSig.CopyTo(tTrack.anSig, 0)
            ReDim tTrack.anRec(tTrack.nNumSignals - 1)
            anRec.CopyTo(tTrack.anRec, 0)
        End Sub

    End Structure


End Class
