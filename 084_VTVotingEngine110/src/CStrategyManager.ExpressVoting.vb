' Runs a fast voting pass for the strategy manager and provides helpers that find, copy and move
' strategy orders over signal arrays indexed by bar. VoteStrategiesExpress attaches every run's
' signals under the shared signal set. It has the ranking, vote and stops blocks process them in
' that order, then labels each surviving vote with strategy text taken from the vote made before
' stops. FindOrder, CopyOrder and AdjustOrder work on COrderStrategy records whose entry and exit
' fields are bar indexes into integer signal arrays. Each bar's value in those arrays carries bit
' flags that the helpers mask, move or merge.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.Utilities
Imports ZenveLor.Constants
Imports ZenveLor.Exceptions
Imports ZenveLor.Utilities.modMath
Imports ZenveLor.Logging
Imports ZenveLor.Remoting
Imports ZenveLor.Utilities.modString
Imports VTDataStoreAPI110
Imports VelnoMex
Imports VelnoMex.modProfit
Imports VelnoMex.modSignals

Imports VTVotingEngine110.BlockStops

Partial Public Class CStrategyManager
    Inherits CStrategyBlockBase
    Implements IStrategyManager
#Region "CStrategyManager Declarations"

#Region "Local Variable Declarations"

#End Region

#End Region

#Region "CStrategyManager Methods"

    ''' <summary>
    ''' Returns False when no run produced a voted signal, or when voting or stops leave no votes;
    ''' otherwise it stores one source label per final vote and returns True.
    ''' </summary>
    Private Function VoteStrategiesExpress(ByVal aoStrategyRun() As TypeStrategyRun, ByVal nNumRun As Integer, _
                                           ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, _
                                           ByVal nCompression As Short, ByVal nStartRec As Integer, _
                                           ByVal nNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, _
                                           ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase) As Boolean

        Dim nRun As Integer
        Dim anSigVote() As Integer, anSigRecVote() As Integer, anSrcSigVote() As Integer, anSrcRecVote() As Integer
        Dim asSource() As String, asSigSource() As String
        Dim asTmp() As String
        Dim bAnalyzerSignal As Boolean
        Dim nIndex As Integer
        Dim nRec As Integer

        Dim lNumSigSource As Integer
        Dim lNumVoteSignals As Integer
        Dim lIndex As Integer

        Dim oRankedSignals As CVotingSignalsBase

        bAnalyzerSignal = False
        ' All runs are attached as children even when only one has votes, so the ranking and vote
        ' blocks see every run's signals.
        For nRun = 0 To nNumRun - 1
            oSignals.ChildSignals(nRun) = aoStrategyRun(nRun).moSignals
            If aoStrategyRun(nRun).moSignals.NumVotedSignals(nPeriodicity, nCompression) > 0 Then bAnalyzerSignal = True
        Next
        If bAnalyzerSignal = False Then
            'no real votes
            Return False
        End If

        'rank the analyzer signals
        moRanking.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, Nothing, Nothing)

        'replace the analyzer signals with voted signals
        moVote.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals, Nothing, Nothing)

        ' These records are taken before stops run; the label loop below maps sources to final
        ' votes through them.
        lNumVoteSignals = oSignals.VotedSignals(nPeriodicity, nCompression, anSrcSigVote, anSrcRecVote, Nothing, Nothing)
        If lNumVoteSignals = 0 Then Return False 'no votes generated

        lNumSigSource = oSignals.VotedSignalsSource(nPeriodicity, nCompression, asSigSource)

        'analyze the rest of the signals
        oRankedSignals = New CVotingSignals(msUniqueID, True, False, False, oSignals.NumChildSignals + 1)
        ' Child 0 is the voted set itself and the original runs follow it shifted by one, which is
        ' why the container holds NumChildSignals + 1 children.
        oSignals.CopyTo(oRankedSignals, False, False, False)
        oRankedSignals.ChildSignals(0) = oSignals
        For nIndex = 0 To oSignals.NumChildSignals - 1
            oRankedSignals.ChildSignals(nIndex + 1) = oSignals.ChildSignals(nIndex)
        Next
        ' The stops block gets a result fetched for this symbol rather than the caller's oResult,
        ' and that result is disposed as soon as stops finish.
        oResult = moResultsMgr.GetResult(msUniqueID, oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)

        moStops.Analyze(oDP, nPeriodicity, nCompression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oRankedSignals, Nothing, Nothing)
        oResult.Dispose()

        ' The stops output is copied back into oSignals, so the next VotedSignals call reads the
        ' votes as they stand after stops.
        oRankedSignals.CopyTo(oSignals, True, True, True)

        lNumVoteSignals = oSignals.VotedSignals(nPeriodicity, nCompression, anSigVote, anSigRecVote, Nothing, Nothing)
        If lNumVoteSignals = 0 Then Return False 'no votes generated

        ' Votes that receive no matching source keep an empty label.
        ReDim asSource(lNumVoteSignals - 1)
        For lIndex = 0 To lNumVoteSignals - 1
            asSource(lIndex) = ""
            If MakeFullSignal(anSigVote(lIndex)) Then anSigVote(lIndex) = anSigVote(lIndex) Or &H3000000
        Next

        ' Source entries are paired by index with anSrcRecVote, so source i belongs to the i-th
        ' vote made before stops.
        For lIndex = 0 To lNumSigSource - 1
            ' With a source "x|A|B|C" there are four parts, so the label becomes "A (+2)"; a
            ' source with no "|" gives no label.
            asTmp = asSigSource(lIndex).Split(New Char() {"|"c})
            If asTmp.Length > 1 Then
                If asTmp.Length - 2 > 0 Then asTmp(1) = asTmp(1) & " (+" & (asTmp.Length - 2) & ")"
                ' BinarySearch assumes anSigRecVote is in ascending order; a negative result means
                ' the bar lost its vote during stops, so the label is dropped.
                nRec = Array.BinarySearch(Of Integer)(anSigRecVote, anSrcRecVote(lIndex))
                If nRec >= 0 Then
                    asSource(nRec) = asTmp(1)
                End If
            End If
        Next

        oSignals.SetVoteLineSource(nPeriodicity, nCompression, lNumVoteSignals, asSource)

        Return True

    End Function

    ''' <summary>
    ''' Returns the index of the order whose signal entry lies on nSigRec or up to nTolerance bars
    ''' earlier, or -1 when aoOrders is Nothing or nothing matches.
    ''' </summary>
    Private Function FindOrder(ByVal nSigRec As Integer, ByVal nTolerance As Integer, ByVal aoOrders() As COrderStrategy) As Integer

        If aoOrders Is Nothing Then Return -1

        Dim nNumOrders As Integer = aoOrders.Length
        Dim nIndex As Integer
        Dim nRec As Integer

        ' Bars are scanned from nearest to farthest, so with nSigRec 10 and tolerance 3 the order
        ' checked is 10, 9, 8, 7. The first match wins, and on equal bars the lower index wins.
        For nRec = nSigRec To System.Math.Max(0, nSigRec - nTolerance) Step -1
            ' VB gives And priority over Or, so an order from the trade plans block matches only
            ' on nSigRec itself, while every other source may match anywhere in the tolerance
            ' window.
            For nIndex = 0 To nNumOrders - 1
                'based on the current signal find the order that starts at this signal
                If (StrComp(aoOrders(nIndex).sSource, CBlockTradePlans.BlockName, CompareMethod.Text) <> 0 Or StrComp(aoOrders(nIndex).sSource, CBlockTradePlans.BlockName, CompareMethod.Text) = 0 And nRec = nSigRec) And aoOrders(nIndex).nSigEntryRec = nRec Then
                    Return nIndex
                End If
            Next
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Appends the order's signal entry, entry, exit-type bars in between and, when an exit was
    ''' executed, its exit bars to the compact destination arrays. Signal, record and strategy
    ''' arrays are indexed by slot, while both score arrays are indexed by bar as in the source.
    ''' nRec returns the last bar written.
    ''' </summary>
    Private Sub CopyOrder(ByVal sStrategy As String, ByVal oOrder As COrderStrategy, _
                          ByVal anSrcSig() As Integer, ByVal anLongSrcScore() As Short, ByVal anShortSrcScore() As Short, ByRef nRec As Integer, _
                          ByRef anDstSig() As Integer, ByRef anDstRec() As Integer, ByRef anLongDstScore() As Short, ByRef anShortDstScore() As Short, ByRef anDstStrategy() As String, ByRef nNumDstRec As Integer)

        Dim nRec1 As Integer
        Dim nRec2 As Integer

        ' A bar only opens a new slot when it lies past the last destination bar; otherwise its
        ' bits merge into the last slot. Events must therefore come in ascending bar order.
        If nNumDstRec > 0 Then nRec2 = anDstRec(nNumDstRec - 1) Else nRec2 = -1

        With oOrder
            If .nSigEntryRec > nRec2 Then
                nNumDstRec = nNumDstRec + 1
                nRec2 = .nSigEntryRec
            End If
            ' Only the direction bit for this order's side is cleared before the source's low
            ' three bits are added.
            If .bLong Then
                anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) And Not 1
            Else
                anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) And Not 2
            End If
            anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(.nSigEntryRec) And 7)
            anLongDstScore(.nSigEntryRec) = anLongSrcScore(.nSigEntryRec)
            anShortDstScore(.nSigEntryRec) = anShortSrcScore(.nSigEntryRec)
            anDstRec(nNumDstRec - 1) = .nSigEntryRec
            anDstStrategy(nNumDstRec - 1) = sStrategy
            nRec = .nSigEntryRec
            ' With an empty destination and sigEntry 5, entry 6, a flagged bar 7, sigExit 9 and
            ' exit 10, five slots are used and nRec ends at 10.
            If .nEntryRec > .nSigEntryRec Then
                'intermediate trade that is not a signal
                If .nEntryRec > nRec2 Then
                    nNumDstRec = nNumDstRec + 1
                    nRec2 = .nEntryRec
                End If
                anLongDstScore(.nEntryRec) = anLongSrcScore(.nEntryRec)
                anShortDstScore(.nEntryRec) = anShortSrcScore(.nEntryRec)
                anDstRec(nNumDstRec - 1) = .nEntryRec
                anDstStrategy(nNumDstRec - 1) = sStrategy
                nRec = .nEntryRec
            End If
            anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(.nEntryRec) And &HF133800)

            ' Only bars between entry and signal exit that carry any &H600 bit get a slot; the
            ' rest are skipped.
            For nRec1 = .nEntryRec + 1 To .nSigExitRec
                If (anSrcSig(nRec1) And &H600) <> 0 Then
                    If nRec1 > nRec2 Then
                        nNumDstRec = nNumDstRec + 1
                        nRec2 = nRec1
                    End If

                    anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(nRec1) And &H600)
                    anLongDstScore(nRec1) = anLongSrcScore(nRec1)
                    anShortDstScore(nRec1) = anShortSrcScore(nRec1)
                    anDstRec(nNumDstRec - 1) = nRec1
                    anDstStrategy(nNumDstRec - 1) = sStrategy
                    nRec = nRec1
                End If
            Next

            'ugly code that attempts to fix an ugly situation, strategy process must be improved
            If .nExitExecution <> 0 Then
                ' Exit bars are copied only when the order records an executed exit.
                If .nSigExitRec > nRec2 Then
                    nNumDstRec = nNumDstRec + 1
                    nRec2 = .nSigExitRec
                End If
                anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(.nSigExitRec) And &H7F0)
                anDstRec(nNumDstRec - 1) = .nSigExitRec
                anDstStrategy(nNumDstRec - 1) = sStrategy
                nRec = .nSigExitRec
                If .nExitRec > .nSigExitRec Then
                    'another exit trade that is not a signal
                    If .nExitRec > nRec2 Then
                        nNumDstRec = nNumDstRec + 1
                        nRec2 = .nExitRec
                    End If
                    anDstRec(nNumDstRec - 1) = .nExitRec
                    anDstStrategy(nNumDstRec - 1) = sStrategy
                    nRec = .nExitRec
                End If
                anDstSig(nNumDstRec - 1) = anDstSig(nNumDstRec - 1) Or (anSrcSig(.nExitRec) And &HF0C0000)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Moves an order's signal entry, and its entry when earlier, forward to nCrtRec, carrying the
    ''' flags in anSig with them. Because arrays pass by reference, the caller sees the flag
    ''' changes. It returns False when the order enters at or before nLastExitRec or when its span
    ''' ends before it starts.
    ''' </summary>
    Private Function AdjustOrder(ByRef oOrder As COrderStrategy, ByVal oDP As CNSDPBase, ByVal anSig() As Integer, ByVal nCrtRec As Integer, _
ByVal oProfitData As IProfitData, ByVal tCommissions As TypeTradeCommissions, ByVal nLastExitRec As Integer) As Boolean

        Dim nIndex As Integer
        Dim nSignals As Integer
        Dim nRec1 As Integer
        Dim nRec2 As Integer
        Dim tProfit As TypeProfit

        If oOrder.nEntryRec <= nLastExitRec Then Return False

        ' An order that already signals on or after nCrtRec is accepted unchanged.
        If oOrder.nSigEntryRec >= nCrtRec Then Return True
        ' The original flags of nCrtRec are kept here before the signal entry's flags overwrite
        ' them.
        nSignals = anSig(nCrtRec)
        anSig(nCrtRec) = anSig(oOrder.nSigEntryRec)
        anSig(oOrder.nSigEntryRec) = 0
        oOrder.nSigEntryRec = nCrtRec
        oOrder.dSigEntryDate = oDP.Date(nCrtRec)
        ' An entry earlier than nCrtRec is re-priced at that bar's close, and its exchange rate
        ' and margin are recomputed from the profit data.
        If oOrder.nEntryRec < nCrtRec Then
            'merge signals
            anSig(nCrtRec) = (anSig(nCrtRec) Or anSig(oOrder.nEntryRec))
            anSig(oOrder.nEntryRec) = 0
            oOrder.nEntryRec = nCrtRec
            oOrder.fEntryValue = oDP.Close(oOrder.nEntryRec)

            oProfitData.Calculate(oOrder.nEntryRec, oOrder.fEntryValue, oOrder.nEntryRec, oOrder.fEntryValue)
            oOrder.fEntryExchangeRate = CSng(oProfitData.ExchangeRate)
            oOrder.fMargin = CSng(oProfitData.Margin)

            ' DirectCast throws InvalidCastException unless oDP also implements IOTDP.
            Dim oIotdp As IOTDP = DirectCast(oDP, IOTDP)
            If (oOrder.fEntryValue <> 0 And oOrder.fExitValue <> 0) Then
                tProfit.Calculate(oIotdp.ArrTBO, oIotdp.TradePeriodPC.NumBarsPerYear, oProfitData, tCommissions, oOrder)
            End If

            If Not oOrder.aoOrderTradePlan Is Nothing Then
                For nIndex = 0 To oOrder.aoOrderTradePlan.Length - 1
                    With oOrder.aoOrderTradePlan(nIndex)
                        ' Only trade plan steps older than the current bar are moved up to its
                        ' time, date and close.
                        If .nTBO < oIotdp.TBO(nCrtRec) Then
                            .nTBO = oIotdp.TBO(nCrtRec)
                            .dDate = oIotdp.Date(nCrtRec)
                            .fPrice = oIotdp.Close(nCrtRec)
                        End If
                    End With
                Next
            End If

        ElseIf oOrder.nEntryRec = nCrtRec Then
            ' When the entry is already on nCrtRec, the bar's original flags are added back onto
            ' the moved signal entry.
            anSig(nCrtRec) = anSig(nCrtRec) Or nSignals
        End If

        ' The span covers the earliest entry and the latest exit of both signal and trade bars.
        nRec1 = System.Math.Min(oOrder.nEntryRec, oOrder.nSigEntryRec)
        nRec2 = System.Math.Max(oOrder.nExitRec, oOrder.nSigExitRec)
        If nRec2 < nRec1 Then Return False

        Return True

    End Function

#End Region
End Class
