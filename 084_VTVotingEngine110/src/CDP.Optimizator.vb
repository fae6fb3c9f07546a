' Searches for strategy parameter values that maximise a chosen backtest metric.
' OptimizeRangeParam sweeps one parameter over a stepped range. OptimizeMultiParams seeds a vector
' of current values from defaults and passes it to the recursive OptimizeMulti, which nests one
' loop per parameter so that every grid combination gets tested. For each candidate, a delegate
' supplied by the caller rebuilds the signal array, and OptimizeProfit applies stops, computes
' profit over the record window and compares the chosen metric with a running best held ByRef. The
' winning values are recorded only when that best strictly improves, and with bCopySig set the
' original signals are copied into a working buffer before each evaluation so that every candidate
' starts from the same input.
#Region "Imports"
Imports ZenveLor
Imports VTDataStoreAPI110
Imports System.Runtime.InteropServices
Imports VelnoMex.modUtility
Imports VelnoMex.modFormatUtils
Imports Microsoft.CSharp
Imports System.CodeDom.Compiler
Imports Microsoft.VisualBasic
Imports VTLanguage110
Imports VTLanguage110.modLanguage
Imports VTIndicators110
Imports System.Collections.Generic
Imports QuareRo
Imports VTGraphs110
Imports VTReportingEngine110
Imports VTStops110
Imports VTConsensusMatrixSolver110
Imports VTDateFormat =VelnoMex.modFormatUtils.enuDateForamt
Imports VelnoMex
#End Region


''' <summary>
''' The shared search routines below take everything they need as arguments, so they can be called
''' without an instance and do not touch these fields.
''' </summary>
Friend Class COptimizator
    Private moStrategy As CStrategyBlockBase
    Private moOptimize As INSOptimize

    ''' <summary>
    ''' DirectCast requires the strategy to implement INSOptimize, otherwise construction throws
    ''' InvalidCastException; both fields then refer to the same object.
    ''' </summary>
    Public Sub New(ByVal oStrategy As CStrategyBlockBase)
        moStrategy = oStrategy
        moOptimize = DirectCast(oStrategy, INSOptimize)
    End Sub

    ''' <summary>
    ''' Rebuilds signals for one candidate value of the parameter at nParamIndex. The signal array
    ''' and its count are passed ByRef, so an implementation may replace or resize them, and a False
    ''' return skips scoring for that value.
    ''' </summary>
    Public Delegate Function OptimizeDelegateParamSingle( _
                        ByRef anSig() As Integer, _
                        ByRef nNumSig As Integer, _
                        ByVal oDP As CNSDPBase, _
                        ByVal nStartRec As Integer, _
                        ByVal nNumRec As Integer, _
                        ByVal oListArgs As SortedList, _
                        ByVal nParamIndex As Integer, _
                        ByVal fTestParam As Single _
                        ) As Boolean

    ''' <summary>
    ''' Returns True if at least one tested value set a new best metric, and fBestParam is then that
    ''' value; when nothing improves, fBestParam keeps what the caller passed. Scoring always takes
    ''' the non-order path of OptimizeProfit.
    ''' </summary>
    Public Shared Function OptimizeRangeParam( _
                        ByVal oStops As CBlockStops, _
                        ByVal oDP As CNSDPBase, _
                        ByVal oSymbol As INSSymbol, _
                        ByVal anSig() As Integer, _
                        ByVal anLongScore() As Short, _
                        ByVal anShortScore() As Short, _
                        ByVal nNumSig As Integer, _
                        ByVal bCopySig As Boolean, _
                        ByVal nStartRec As Integer, _
                        ByVal nNumRec As Integer, _
                        ByVal nOptimizeBy As enuCalculationType, _
                        ByVal fMin As Single, _
                        ByVal fMax As Single, _
                        ByVal fIncrement As Single, _
                        ByVal nParamIndex As Integer, _
                        ByRef fBestParam As Single, _
                        ByVal Optimizator As OptimizeDelegateParamSingle, _
                        ByVal oListArgs As SortedList _
                        ) As Boolean


        Dim bResult As Boolean
        Dim fParamValue As Single
        Dim tBestProfit As New modProfit.TypeProfitStats
        Dim oDPBase As COTDPBase

        Dim alOrigSig() As Integer

        ' Seeding with the lowest possible values lets the first successfully scored candidate win
        ' for net profit, APR and hit rate; fAvgPerTrade is not seeded here.
        tBestProfit.nHitRate = Integer.MinValue
        tBestProfit.fAPR = Single.MinValue
        tBestProfit.fTotalNet = Single.MinValue
        tBestProfit.fSignificanceRating = Single.MinValue

        ' Without signals there is nothing to score.
        If nNumSig <= 0 Then Return False
        ' Rejects a zero increment, an empty range and an increment that points away from fMax:
        ' fMin 1, fMax 5, step 0.5 gives 4 * 0.5 = 2 and runs, while fMin 5, fMax 1, step -1 gives
        ' 4 and counts down.
        If (fMax - fMin) * fIncrement <= 0 Then Return False

        ' With bCopySig, a private buffer is allocated once and refilled each step; without it the
        ' delegate works directly on the caller's anSig, so each step starts from the previous
        ' step's output.
        If bCopySig Then
            ReDim alOrigSig(nNumSig - 1)
        Else
            alOrigSig = anSig
        End If

        If gtsOptimize.TraceVerbose Then
        End If

        oDPBase = DirectCast(oDP, COTDPBase)

        ' Values accumulate in Single precision, so with a fractional step such as 0.1 the value
        ' reached near fMax can differ slightly from it and the final step can be dropped.
        For fParamValue = fMin To fMax Step fIncrement
            If bCopySig Then
                ' Restores the unmodified signals so every candidate is evaluated from identical
                ' input; the count used is whatever the delegate last left in nNumSig.
                Array.Copy(anSig, alOrigSig, nNumSig)
            End If

            If gtsOptimize.TraceVerbose Then
            End If

            ' tBestProfit changes only inside OptimizeProfit and only on strict improvement, so
            ' ties keep the earlier parameter value.
            If Optimizator(alOrigSig, nNumSig, oDP, nStartRec, nNumRec, oListArgs, nParamIndex, fParamValue) Then
                If OptimizeProfit(oStops, False, oDP, _
                                    oDP.ArrClose, oDPBase.ArrTBO, oDPBase.TradePeriodPC.NumBarsPerYear, _
                                    alOrigSig, anLongScore, anShortScore, nNumSig, nStartRec, nNumRec, nOptimizeBy, _
                                    tBestProfit) Then
                    bResult = True
                    ' The best only ever rises, so the last value that reaches this line is the
                    ' overall winner.
                    fBestParam = fParamValue

                    If gtsOptimize.TraceVerbose Then
                    End If
                End If
            Else
                If gtsOptimize.TraceVerbose Then
                End If
            End If

        Next fParamValue

        If gtsOptimize.TraceVerbose Then
        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Scores one signal set over records nStartRec to nStartRec + nNumRec - 1 inclusive (start 100
    ''' and count 50 cover 100 to 149). It returns True only when the selected metric strictly beats
    ''' tBestProfit, which is then replaced by the new stats.
    ''' </summary>
    Private Shared Function OptimizeProfit( _
                ByVal oStops As CBlockStops, _
                ByVal bOrders As Boolean, _
                ByVal oDP As CNSDPBase, _
                ByVal afClose() As Single, _
                ByVal alTBO() As Integer, _
                ByVal nNumBarsPerYear As Integer, _
                ByVal anSig() As Integer, _
                ByVal anLongScore() As Short, _
                ByVal anShortScore() As Short, _
                ByVal nNumSig As Integer, _
                ByVal nStartRec As Integer, _
                ByVal nNumRec As Integer, _
                ByVal nOptimizeBy As enuCalculationType, _
                ByRef tBestProfit As modProfit.TypeProfitStats) As Boolean

        Dim aTempOrder() As COrderStrategy
        Dim nNumOrders As Integer
        Dim tTC As TypeTradeCommissions
        Dim tProfit As New modProfit.TypeProfitStats

        ' Order path: stops turn the signals into an order list, and profit is computed from those
        ' orders.
        If bOrders Then
            nNumOrders = oStops.ApplyStops(oDP, _
                        alTBO, _
                        afClose, _
                        nNumBarsPerYear, _
                        tTC, _
                        Nothing, _
                        Nothing, _
                        anSig, _
                        Nothing, _
                        nNumSig, _
                        aTempOrder, _
                        nStartRec, _
                        nStartRec + nNumRec - 1, _
                        False, False, False, False _
                        )

            ' With no orders there is nothing to measure, so the candidate cannot win.
            If nNumOrders = 0 Then Return False

            If Not tProfit.Calculate( _
                            alTBO, _
                            afClose, _
                            nNumBarsPerYear, _
                            oDP.ProfitData, _
                            aTempOrder, _
                            nNumOrders, _
                            nStartRec, _
                            nNumRec) Then

                Return False
            End If

        Else
            ' Signal path: stops work on the signals using the long and short scores, and profit
            ' is then computed straight from the signals.
            If Not oStops.ApplyStops(oDP, anSig, anLongScore, anShortScore, _
                                                    nNumSig, nStartRec, _
                                                    nStartRec + nNumRec - 1, _
                                                    False, False) Then
                Return False
            End If

            tProfit.Calculate(anSig, afClose, alTBO, nNumBarsPerYear, _
                                                         oDP.ProfitData, _
                                                         nStartRec, nNumRec)
        End If

        ' Only the selected metric is compared, and the comparison is strict. fSignificanceRating
        ' is seeded by callers but is not one of the selectable criteria here.
        Select Case nOptimizeBy
            Case enuCalculationType.enuCalculationTypeNetProfit
                If gtsOptimize.TraceVerbose Then
                End If

                If tBestProfit.fTotalNet < tProfit.fTotalNet Then
                    tBestProfit = tProfit
                    Return True
                End If

            Case enuCalculationType.enuCalculationTypeAPR
                If gtsOptimize.TraceVerbose Then
                End If

                If tBestProfit.fAPR < tProfit.fAPR Then
                    tBestProfit = tProfit
                    Return True
                End If

            Case enuCalculationType.enuCalculationTypeHitRate
                If gtsOptimize.TraceVerbose Then
                End If

                If tBestProfit.nHitRate < tProfit.nHitRate Then
                    tBestProfit = tProfit
                    Return True
                End If

            Case enuCalculationType.enuCalculationTypeAvgPerTrade
                If gtsOptimize.TraceVerbose Then
                End If

                If tBestProfit.fAvgPerTrade < tProfit.fAvgPerTrade Then
                    tBestProfit = tProfit
                    Return True
                End If

            ' An unrecognised metric never counts as an improvement, so the whole search reports
            ' no result.
            Case Else
                Return False
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Like the single-parameter delegate, but it receives the full current parameter vector; that
    ''' array is reused and overwritten for every later candidate.
    ''' </summary>
    Public Delegate Function OptimizeDelegateMultiParamSingle( _
                        ByRef anSig() As Integer, _
                        ByRef nNumSig As Integer, _
                        ByVal oDP As CNSDPBase, _
                        ByVal nStartRec As Integer, _
                        ByVal nNumRec As Integer, _
                        ByVal oListArgs As SortedList, _
                        ByVal afParams() As Single _
                        ) As Boolean

    ''' <summary>
    ''' Runs a grid search over nNumParams parameters, where abOptimize marks which ones vary and
    ''' the rest stay at their afDef value. On success afOpt holds the best combination; every
    ''' per-parameter array is indexed 0 to nNumParams - 1.
    ''' </summary>
    Public Shared Function OptimizeMultiParams( _
                        ByVal oStops As CBlockStops, _
                        ByVal bOrders As Boolean, _
                        ByVal oDP As CNSDPBase, _
                        ByVal oSymbol As INSSymbol, _
                        ByVal anSig() As Integer, _
                        ByVal anLongScore() As Short, _
                        ByVal anShortScore() As Short, _
                        ByVal nNumSig As Integer, _
                        ByVal bCopySig As Boolean, _
                        ByVal nStartRec As Integer, _
                        ByVal nNumRec As Integer, _
                        ByVal nOptimizeBy As enuCalculationType, _
                        ByVal abOptimize() As Boolean, _
                        ByVal afMin() As Single, _
                        ByVal afMax() As Single, _
                        ByVal afInc() As Single, _
                        ByVal afDef() As Single, _
                        ByVal afOpt() As Single, _
                        ByVal nNumParams As Integer, _
                        ByVal Optimizator As OptimizeDelegateMultiParamSingle, _
                        ByVal oListArgs As SortedList _
                        ) As Boolean

        Dim bResult As Boolean
        Dim nI As Integer
        Dim alOrigSig() As Integer
        Dim nKeyTimer As Long
        Dim oDPBase As COTDPBase
        Dim tBestProfit As New modProfit.TypeProfitStats
        Dim afParamsInner() As Single

        ' Same seeding as the single-parameter sweep, so the first scored combination wins for the
        ' seeded metrics.
        tBestProfit.nHitRate = Integer.MinValue
        tBestProfit.fAPR = Single.MinValue
        tBestProfit.fTotalNet = Single.MinValue
        tBestProfit.fSignificanceRating = Single.MinValue

        If nNumSig <= 0 Then Return False

        ' Buffering works as in the single sweep; OptimizeMulti refills alOrigSig before each
        ' combination when bCopySig is set.
        If bCopySig Then
            ReDim alOrigSig(nNumSig - 1)
        Else
            alOrigSig = anSig
        End If

        If gtsOptimize.TraceVerbose Then
            For nI = 0 To nNumParams - 1
            Next nI

            nKeyTimer = Now.Ticks
        End If

        ' DirectCast throws if oDP is not a COTDPBase, which supplies the trade-bar array and bars
        ' per year.
        oDPBase = DirectCast(oDP, COTDPBase)

        ' afDef is copied whole, so it must have no more than nNumParams elements or CopyTo
        ' throws; the recursion then overwrites these entries.
        ReDim afParamsInner(nNumParams - 1)
        afDef.CopyTo(afParamsInner, 0)
        ' Starting at the last index makes the highest-index parameter the outermost loop and
        ' index 0 the innermost.
        bResult = OptimizeMulti(oStops, bOrders, _
                                oDP, oDP.ArrClose, oDPBase.ArrTBO, _
                                oDPBase.TradePeriodPC.NumBarsPerYear, _
                                anSig, anLongScore, anShortScore, _
                                nNumSig, alOrigSig, bCopySig, _
                                nStartRec, nNumRec, nOptimizeBy, _
                                abOptimize, afMin, afMax, afInc, afDef, _
                                afParamsInner, afOpt, _
                                nNumParams, nNumParams - 1, tBestProfit, Optimizator, oListArgs)

        ' afOpt is written only on improvement, so with none it would keep the caller's contents;
        ' copying the defaults gives a defined result, and afOpt must be at least as long as
        ' afDef.
        If bResult = False Then afDef.CopyTo(afOpt, 0)

        If gtsOptimize.TraceVerbose Then
            Call TraceTiming(nKeyTimer, "Optimization took ")
        End If

        Return bResult
    End Function

    ' Multiple Params - Should be called with nParNum = num_params - 1
    Private Shared Function OptimizeMulti( _
                    ByVal oStops As CBlockStops, _
                    ByVal bOrders As Boolean, _
                    ByVal oDP As CNSDPBase, _
                    ByVal afClose() As Single, _
                    ByVal anTBO() As Integer, _
                    ByVal nNumBarsPerYear As Integer, _
                    ByVal anSig() As Integer, _
                    ByVal anLongScore() As Short, _
                    ByVal anShortScore() As Short, _
                    ByVal nNumSig As Integer, _
                    ByVal anSigWork() As Integer, _
                    ByVal bCopySig As Boolean, _
                    ByVal nStartRec As Integer, _
                    ByVal nNumRec As Integer, _
                    ByVal nOptimizeBy As enuCalculationType, _
                    ByVal abOptimize() As Boolean, _
                    ByVal afMin() As Single, _
                    ByVal afMax() As Single, _
                    ByVal afInc() As Single, _
                    ByVal afDef() As Single, _
                    ByVal afCur() As Single, _
                    ByVal afOpt() As Single, _
                    ByVal nNumParams As Integer, _
                    ByVal nParNum As Integer, _
                    ByRef tBestProfit As modProfit.TypeProfitStats, _
                    ByVal Optimizator As OptimizeDelegateMultiParamSingle, _
                    ByVal oListArgs As SortedList _
                    ) As Boolean

        ' Each level fixes afCur(nParNum) and recurses with nParNum - 1, so the call stack forms
        ' one nested loop per parameter. Varying index 1 over 1 to 3 step 1 and index 0 over 10 to
        ' 20 step 5 gives 9 evaluations, ordered (10,1), (15,1), (20,1), (10,2) and so on, written
        ' as (afCur(0), afCur(1)).
        Dim fParamValue As Single
        Dim nI As Integer
        Dim bResult As Boolean
        Dim sTemp As String

        ' Base case: every index has been assigned, so this complete combination is evaluated.
        If nParNum < 0 Then
            ' Refreshes the working buffer so this combination is not scored on signals altered by
            ' the previous one.
            If bCopySig Then
                Array.Copy(anSig, anSigWork, nNumSig)
            End If

            If gtsOptimize.TraceVerbose Then
                sTemp = ""
                For nI = 0 To nNumParams - 1
                    sTemp = sTemp & afCur(nI) & ","
                Next nI
            End If

            ' If either step fails, including when the metric does not strictly improve, the
            ' method returns False and leaves afOpt untouched.
            If Not Optimizator(anSigWork, nNumSig, oDP, nStartRec, nNumRec, oListArgs, afCur) Then Return False
            If Not OptimizeProfit(oStops, bOrders, oDP, afClose, anTBO, nNumBarsPerYear, anSigWork, anLongScore, anShortScore, _
                                nNumSig, nStartRec, nNumRec, nOptimizeBy, tBestProfit) Then Return False

            ' afCur keeps changing as the loops continue, so the winning combination is copied
            ' element by element.
            For nI = 0 To nNumParams - 1
                afOpt(nI) = afCur(nI)
            Next nI

            Return True
        End If

        ' A parameter that is not optimised contributes one pass at its default value.
        If abOptimize(nParNum) = False Then
            afCur(nParNum) = afDef(nParNum)
            Return OptimizeMulti(oStops, bOrders, _
                                 oDP, afClose, anTBO, nNumBarsPerYear, _
                                 anSig, anLongScore, anShortScore, nNumSig, anSigWork, _
                                 bCopySig, nStartRec, nNumRec, _
                                 nOptimizeBy, _
                                 abOptimize, afMin, afMax, afInc, _
                                 afDef, afCur, afOpt, nNumParams, _
                                 nParNum - 1, tBestProfit, Optimizator, oListArgs)
        End If

        ' A zero or negative increment pins the parameter at afMin, not afDef, for a single pass.
        If afInc(nParNum) <= 0 Then
            afCur(nParNum) = afMin(nParNum)
            bResult = OptimizeMulti(oStops, bOrders, _
                                    oDP, afClose, anTBO, nNumBarsPerYear, _
                                    anSig, anLongScore, anShortScore, nNumSig, anSigWork, _
                                    bCopySig, nStartRec, nNumRec, _
                                    nOptimizeBy, _
                                    abOptimize, afMin, afMax, afInc, _
                                    afDef, afCur, afOpt, nNumParams, _
                                    nParNum - 1, tBestProfit, Optimizator, oListArgs)
        Else
            ' Uses the same direction check as the single sweep. Because the product is zero when
            ' afMin equals afMax, such a parameter returns False for its whole subtree without
            ' evaluating anything.
            If (afMax(nParNum) - afMin(nParNum)) * afInc(nParNum) <= 0 Then Return False

            ' afCur is shared by all levels, so setting this slot before recursing makes the value
            ' visible to the base case.
            For fParamValue = afMin(nParNum) To afMax(nParNum) Step afInc(nParNum)
                afCur(nParNum) = fParamValue
                ' Or, unlike OrElse, always evaluates the recursive call, so the grid keeps
                ' running after an earlier success; short-circuiting would skip all remaining
                ' combinations.
                bResult = bResult Or OptimizeMulti(oStops, bOrders, _
                                             oDP, afClose, anTBO, nNumBarsPerYear, _
                                             anSig, anLongScore, anShortScore, nNumSig, anSigWork, _
                                             bCopySig, nStartRec, nNumRec, _
                                             nOptimizeBy, _
                                             abOptimize, afMin, afMax, afInc, _
                                             afDef, afCur, afOpt, nNumParams, _
                                             nParNum - 1, tBestProfit, Optimizator, oListArgs)
            Next fParamValue
        End If

        ' True if any combination in this subtree improved the best.
        Return bResult
    End Function
End Class

Partial Public Class CDP
    Inherits COTDPBase
End Class
