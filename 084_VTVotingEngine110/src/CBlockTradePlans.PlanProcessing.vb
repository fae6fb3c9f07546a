Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Runtime.Serialization
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports ZenveLor.SERIALIZATION_MODE
Imports VelnoMex.CStrategyBlockUtils
Imports VelnoMex.CArrayUtils
Imports VelnoMex.CDateUtils
Imports VelnoMex.modSignals
Imports VelnoMex.modString
Imports VelnoMex.modStatistics
Imports VTReportingEngine110

Partial Public Class CBlockTradePlans
    Inherits CStrategyBlockBase
    Implements ISerializable



#Region " Constants "

    ''' <summary>
    ''' A leg holding this quantity or less counts as flat when the data ends.
    ''' </summary>

#End Region

#Region " Private Variables "

#End Region

#Region " Main Method: ApplyPlan "

    ''' <summary>
    ''' Simulates the long or short plan for one signal from nStartRec, writes entry, exit and
    ''' rejection codes into anSig and fills oOrder. Returns False without touching anSig when
    ''' nStartRec is not positive or the template has no plan for that direction.
    ''' </summary>
    Private Function ApplyPlan(ByVal bLong As Boolean, _
                               ByVal oDP As CNSDPBase, _
                               ByVal oOTDP As COTDPBase, _
                               ByVal anTBO() As Int32, _
                               ByVal anLongScore() As Int16, _
                               ByVal anShortScore() As Int16, _
                               ByVal anSig() As Int32, _
                               ByVal nStartRec As Int32, _
                               ByVal nEndRec As Int32, _
                               ByVal nSigRec As Int32, _
                               ByVal sStrategyName As String, _
                               ByVal tCommissions As TypeTradeCommissions, _
                               ByRef oOrder As COrderStrategy, _
                               ByVal nNumBarsPerYear As Int32, _
                               ByVal bMechanicalExits As Boolean, _
               Optional ByVal oTemplate As ITradePlanTemplate = Nothing, _
               Optional ByVal sUniqueID As String = "", _
                    Optional ByRef fAPRNet As Single = 0.0F, _
                    Optional ByRef fAPRGross As Single = 0.0F) _
        As Boolean

        Dim bPlanApplied As Boolean
        Dim bAllPositionsClosed As Boolean
        Dim bNoTradePlan As Boolean

        Dim nExecution As Integer
        Dim nExitCode As Integer

        Dim fTotalPositionValue As Single

        Dim fTotalPctHeld As Single
        Dim fTotalAPRNet As Single
        Dim fTotalAPRGross As Single

        Dim dPctHeld As Single

        Dim nLeg As Integer

        Dim nStep As Integer

        Dim oCurrPos As CTradePlanPosition

        Dim oData As New CTradePlanData

        'Exit if no valid signal is found for this plan
        If nStartRec <= 0 Then Return False

        If bLong Then
            oData.oBasePlan = moBaseTemplate.LongPlan
        Else
            oData.oBasePlan = moBaseTemplate.ShortPlan
        End If

        If oData.oBasePlan Is Nothing Then Return False

        '*******************************************************
        ' 04/05/2007 Application of the option selection criterions must be done 
        ' on the base plan, otherwise it doesn't know about the NumDaysFromExpiration (it gets 
        ' recalculated at each step and gives the wrong expiration)
        '
        If oData.oBasePlan.TemplateTarget = ITradePlanTemplate.enuTemplateTarget.enuOptions AndAlso _
           oData.oBasePlan.OptionSearchSettings.SearchOptionSpace Then
            oData.oTradePlan = moTradePlanMgr.FindOptionPlan(moBaseTemplate, oOTDP, nStartRec, bLong, 100.0F, False, False)
        ElseIf bLong Then
            oData.oTradePlan = oTemplate.LongPlan
        Else
            oData.oTradePlan = oTemplate.ShortPlan
        End If

        bNoTradePlan = oData.oTradePlan Is Nothing

        If bNoTradePlan Then
            oData.bCancelledEntry = True
        Else

            ' Apply ratio weights second component if its a spread
            If oTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuSpreads Then
                moTradePlanMgr.CreateSpreadPlan(oData.oTradePlan, False)
                ' The spread ratio uses the second pair weight at the entry bar.
                oData.oTradePlan.ApplySpreadRatio(oDP.PairWeight2(nStartRec))
            End If

            oData.oTradePlan.InitialQuantity = 1.0F

            oData.oStrategyOrder = New COrderStrategy
            oData.colPositions = New SortedList(Of Int32, CTradePlanPosition)
            oData.colOptionData = New SortedList(Of Int32, IOptionContract)

            oData.oDP = oDP
            oData.oOTDP = oOTDP

            oData.nSigRec = nSigRec
            oData.nStartRec = nStartRec
            oData.nRec = nStartRec
            oData.nEndRec = nEndRec

            oData.anLongScore = anLongScore
            oData.anShortScore = anShortScore

            oData.tCommissions = tCommissions

            oData.nNumBarsPerYear = nNumBarsPerYear

            oData.sStrategyName = sStrategyName

            'Used to verify if the conditions applies to this specific execution of the system
            oData.sUniqueID = sUniqueID

            oData.nUnderlyerLegID = oData.oTradePlan.UnderlyerLegID

            ' This is the denominator for each step's share of the position in the APR loop. It is
            ' taken after the quantity has been fixed at 1.
            fTotalPositionValue = LargestExposure(oData.oTradePlan)

            'Apply the first step - this is the one that will receive the function parameters
            ReDim oData.oStrategyOrder.aoOrderTradePlan(10)
            ProcessPlan(oData, False)

            If oData.nNumPlanOrders > 0 Then
                ReDim Preserve oData.oStrategyOrder.aoOrderTradePlan(oData.nNumPlanOrders - 1)
            Else
                ' Nothing, not an empty array, marks a trade with no plan orders; later code tests
                ' for Nothing before reading dates.
                oData.oStrategyOrder.aoOrderTradePlan = Nothing
            End If

            'Add the Orders array to the strategy order
            oOrder.bLong = bLong
            oOrder.sSource = sUniqueID
            oOrder.nSigEntryRec = nSigRec
            oOrder.dSigEntryDate = oDP.Date(nSigRec)
            If oData.bCancelledEntry = False Then oOrder.nEntryRec = oData.oStrategyOrder.nEntryRec

            'Note that this is probably incomplete 
            oOrder.aoOrderTradePlan = oData.oStrategyOrder.aoOrderTradePlan
            If Not oOrder.aoOrderTradePlan Is Nothing Then
                oOrder.dEntryDate = oData.oStrategyOrder.aoOrderTradePlan(0).dDate
            End If

        End If

        'Point the signal to the first entry of the trade plan
        If Not oData.bCancelledEntry Then
            ' The plan counts as applied only once the strategy order's source has been set during
            ' processing.
            bPlanApplied = Not (oData.oStrategyOrder.sSource Is Nothing)

            If bPlanApplied Then

                ' Calculating APR1
                For Each oCurrPos In oData.colPositions.Values
                    ' For each Step
                    For nStep = 0 To oCurrPos.nNumPlanExits - 1
                        ' Each step's return is weighted by its share of the largest exposure
                        ' times its time width. Example: exposure 1000; step A invests 500 for
                        ' width 0.5 at net 0.2; step B invests 500 for width 1.0 at 0.1. The
                        ' totals are 0.10 and 0.75, so fAPRNet is 0.10 / 0.75 * 100 = 13.33.
                        dPctHeld = oCurrPos.afAmountInvested(nStep) / fTotalPositionValue

                        fTotalAPRNet += dPctHeld * oCurrPos.afTimeWidth(nStep) * oCurrPos.afReturnNet(nStep)
                        fTotalAPRGross += dPctHeld * oCurrPos.afTimeWidth(nStep) * oCurrPos.afReturnGross(nStep)

                        fTotalPctHeld += dPctHeld * oCurrPos.afTimeWidth(nStep)
                    Next
                Next

                If fTotalPctHeld <> 0.0F Then

                    'Average APR2 is the sum of the weighted time_width (the weight is the percent of
                    ' the position at that specific exit for a given number of days out of the total days exposed
                    fAPRNet = fTotalAPRNet / fTotalPctHeld * 100.0F

                    'Save the average APR2 Gross for the trade
                    fAPRGross = fTotalAPRGross / fTotalPctHeld * 100.0F

                End If

            End If

            If Not bPlanApplied Then
                ' These execution flags are ORed into the signal array at the entry bar. A plan
                ' that was not applied gets &HF000000 plus the long or short bit; an applied plan
                ' gets &H7000000.
                nExecution = &HF000000
                If bLong Then
                    nExecution = nExecution Or &H1000
                Else
                    nExecution = nExecution Or &H2000
                End If
            Else
                nExecution = &H7000000
            End If

            'Check if the whole plan is completed
            bAllPositionsClosed = (oData.oStrategyOrder.nExitRec >= nEndRec And Not oData.oTradePlan.Completed) And bPlanApplied

            'Close out orders that are open at the end of the data
            If bAllPositionsClosed And (oData.oStrategyOrder.nEntryRec <= nEndRec) Then

                ' Only a leg still holding more than MIN_QUANTITY sets the exit code. If every leg
                ' is flat, nExitCode stays zero and the exit bar gets no code from it.
                For Each oCurrPos In oData.colPositions.Values
                    If Math.Abs(oCurrPos.fClosableQuantity) > CBlockTradePlans.MIN_QUANTITY Then
                        If oData.nFinalExitCode = 0 Then
                            nExitCode = 496
                        Else
                            nExitCode = oData.nFinalExitCode
                        End If
                    End If
                Next

                oOrder.asStops = oData.oStrategyOrder.asStops
                oOrder.afStopLevels = oData.oStrategyOrder.afStopLevels
                oOrder.abStopActive = oData.oStrategyOrder.abStopActive

            ElseIf oData.oTradePlan.Completed Then
                ' A plan that ran through to its last step with no final code recorded gets code
                ' 432 at the strategy order's exit bar.
                nExitCode = &H7000000
                If oData.nFinalExitCode = 0 Then
                    oData.nFinalExitCode = 432
                    oData.nFinalExitRec = oData.oStrategyOrder.nExitRec
                End If

            Else
                nExitCode = 496
            End If

            'Clean up existing exits after any forced exit
            For nLeg = nSigRec + 1 To oData.oStrategyOrder.nExitRec - 1
                ' Raw strategy signals between the signal bar and the exit bar are cleared, so
                ' they cannot start or end another trade inside this one. When the exit is on or
                ' right after the signal bar, the loop does nothing.
                anSig(nLeg) = 0
            Next

            With oData.oStrategyOrder
                If ((anSig(.nExitRec) = 1 OrElse anSig(.nExitRec) = 2) AndAlso _
                    (.nEntryRec < .nExitRec OrElse .nEntryRec = nEndRec AndAlso .nEntryRec <> nSigRec) AndAlso _
                    (bAllPositionsClosed Or Not bPlanApplied)) OrElse Not bPlanApplied Then
                    ' The raw exit signal (1 or 2) on the exit bar is cleared when the plan closed
                    ' the position itself. A plan that was not applied always clears that bar.
                    anSig(oData.oStrategyOrder.nExitRec) = 0
                End If

                'Signal - we always look to add up an entry price on the same signal where
                'we exit (even if it was just cleared up previously).
                If bLong Then
                    ' The entry bar is marked before the exit bar on purpose. When entry and exit
                    ' fall on the same bar, the entry's direction bits are already set, so a 496
                    ' or zero exit code is not ORed in there. Only an explicit exit code, with its
                    ' &H40000 or &H80000 bit, still gets added.
                    If (anSig(.nEntryRec) And &HF0000) = 0 Then anSig(.nEntryRec) = anSig(.nEntryRec) Or &H10000 Or nExecution
                    If nExitCode <> 496 And nExitCode <> 0 Then
                        anSig(.nExitRec) = anSig(.nExitRec) Or &H40000 Or nExitCode
                    ElseIf (anSig(.nExitRec) And &HF0000) = 0 Then
                        anSig(.nExitRec) = anSig(.nExitRec) Or nExitCode
                    End If
                Else
                    If (anSig(.nEntryRec) And &HF0000) = 0 Then anSig(.nEntryRec) = anSig(.nEntryRec) Or &H20000 Or nExecution
                    If nExitCode <> 496 And nExitCode <> 0 Then
                        anSig(.nExitRec) = anSig(.nExitRec) Or &H80000 Or nExitCode
                    ElseIf (anSig(.nExitRec) And &HF0000) = 0 Then
                        anSig(.nExitRec) = anSig(.nExitRec) Or nExitCode
                    End If
                End If
            End With

            ' ORing a zero final code leaves the bar unchanged.
            anSig(oData.nFinalExitRec) = anSig(oData.nFinalExitRec) Or oData.nFinalExitCode

            'Used to be only if a plan was applied in this plan... Now add it no matter what.
            'Backwards compatibility should be automatic
            If bLong Then
                ' The score is read at the signal bar, whether or not a plan was applied.
                If Not anLongScore Is Nothing Then oOrder.nADV = anLongScore(oOrder.nSigEntryRec)
            Else
                If Not anShortScore Is Nothing Then oOrder.nADV = anShortScore(oOrder.nSigEntryRec)
            End If

            'Last order - is it the same as the first one (no break in trade) > if not tag it to CEF (also applied if no plan at all)
            'Must be separated to have proper trade separation when all open orders were closed on purpose
            'CEF should only be applied for "Data Ended", so if the order of the same signal was active through the last date of the data
            If bPlanApplied Then
                ' The final exit bar from a plan condition is used only when it lies inside the
                ' trade's entry-to-exit span; otherwise the strategy order's exit bar is used.
                If oData.nFinalExitRec >= oData.oStrategyOrder.nEntryRec And oData.nFinalExitRec <= oData.oStrategyOrder.nExitRec Then
                    oOrder.nSigExitRec = oData.nFinalExitRec
                Else
                    oOrder.nSigExitRec = oData.oStrategyOrder.nExitRec
                End If
            Else
                oOrder.nSigExitRec = oData.oStrategyOrder.nExitRec
            End If

            oOrder.dSigExitDate = oDP.Date(oOrder.nSigExitRec)
            If Not oOrder.aoOrderTradePlan Is Nothing Then
                oOrder.dExitDate = oData.oStrategyOrder.aoOrderTradePlan(oData.oStrategyOrder.aoOrderTradePlan.Length - 1).dDate
            End If

            COrders.CalcEntryExitPriceForWholePosition(oOrder, oOrder.fEntryValue, oOrder.fExitValue)

            With oData.oStrategyOrder
                oOrder.fEntryExchangeRate = .fEntryExchangeRate
                oOrder.nEntryExecution = nExecution

                oOrder.nExitRec = .nExitRec
                If oData.oStrategyOrder.nExitRec <> 0 Then oOrder.nExitRec = oData.oStrategyOrder.nExitRec
                oOrder.fExitExchangeRate = .fExitExchangeRate

                'at end, if the trade was closed early through a plan, then mark it as the trade plan
                If bPlanApplied Then oOrder.nExitExecution = nExitCode

                'Pass the trade plan margin value 
                oOrder.fMargin = .fMargin
            End With
        Else
            ' For a cancelled entry, the signal bar and every bar before the entry are cleared.
            ' The entry bar gets the direction bit plus &H1000 or &H2000.
            oOrder.nEntryExecution = &H100000

            'Tag order as inactive for now, in order to be consistent across the board
            anSig(nSigRec) = 0

            'No trade as the first level was not reached
            If Not (oData.oStrategyOrder Is Nothing) Then
                With oData.oStrategyOrder
                    For nLeg = nSigRec + 1 To oData.oStrategyOrder.nEntryRec - 1
                        anSig(nLeg) = 0
                    Next

                    'Entering a trade - cancel it
                    If bLong Then
                        anSig(.nEntryRec) = anSig(.nEntryRec) Or &H10000 Or &H1000
                    Else
                        anSig(.nEntryRec) = anSig(.nEntryRec) Or &H20000 Or &H2000
                    End If
                End With
            End If
        End If

        'Clean up: Only issue a signal if there is an entering price that is not same day => so if not bAllPositionsClosed
        If Not oData.oStrategyOrder Is Nothing AndAlso (Not bPlanApplied OrElse oData.bCancelledEntry) Then
            ' &H30000 covers both the long and the short entry bit, so the &H100000 flag is only
            ' added to a bar that actually carries an entry mark.
            If (anSig(oData.oStrategyOrder.nEntryRec) And &H30000) <> 0 Then
                anSig(oData.oStrategyOrder.nEntryRec) = anSig(oData.oStrategyOrder.nEntryRec) Or &H100000
            End If
        End If

        oOrder.bMechanical = bMechanicalExits

        ' The plan objects are reused for the next signal, so their run state is cleared on every
        ' path before returning. True is returned whenever a trade plan was found, even if its
        ' entry was cancelled.
        ResetPlan(oData.oTradePlan, oData.oBasePlan)

        Return Not bNoTradePlan

    End Function

#End Region

#Region " Sub-Methods "

    ''' <summary>
    ''' Clears the run state of every step, condition and order so the same plan object can be
    ''' applied to the next signal. Option and spread orders are restored from oBasePlan by the same
    ''' step, condition and order index, so both plans must have the same shape. Only exceptions
    ''' accepted by FilterNativeException are caught and logged; all others propagate.
    ''' </summary>
    Public Sub ResetPlan(ByVal oTradePlan As ITradePlan, _
                         ByVal oBasePlan As ITradePlan)
        Dim sError As String
        sError = String.Empty
        Try
            If Not oTradePlan Is Nothing Then

                oTradePlan.Started = False
                oTradePlan.Completed = False
                oTradePlan.CurrentStep = 0
                oTradePlan.PreviousStep = 0

                For nStep As Integer = 0 To oTradePlan.Steps.Count - 1
                    With oTradePlan.Steps(nStep)
                        .Completed = False
                        .Started = False
                        .StartDate = Nothing
                        .CompletedDate = Nothing

                        For nCond As Integer = 0 To .Conditions.Count - 1
                            With .Conditions(nCond)
                                .ConditionMet = False
                                .Satisfied = False
                                .DateSatisfied = Nothing
                                .DateModified = Nothing

                                For nOrder As Integer = 0 To .Orders().Count - 1
                                    Dim oOrder As ITradePlanOrder = .Orders()(nOrder)
                                    With oOrder
                                        .OrderSubmitted = False
                                        .OrderFilled = False
                                        .SubmittedPrice = 0.0R
                                        .ExecutedPrice = 0.0R
                                        .OrderEvent = IOrder.enuOrderEvent.enuOrderNotSubmitted
                                        .Quantity = 0
                                        .OrderNumber = ""
                                        .OrderToken = ""
                                        .DateSubmitted = Nothing
                                        .DateExecuted = Nothing
                                        ' Offsets are cleared only for market-on-close and
                                        ' virtual-dependent orders; other orders keep their
                                        ' configured offsets between signals.
                                        If .OrderType = IOrder.enuOrderType.enuMarketClose OrElse COrderUtils.IsVirtualDependent(oOrder) Then
                                            .StopOffset = 0.0R
                                            .LimitOffset = 0.0R
                                        End If
                                        .StopTriggered = False

                                        'Special condition - we reset the option contract every time - so it doesn't get forwarded
                                        If .OrderClass = IOrder.enuOrderClass.enuCall OrElse .OrderClass = IOrder.enuOrderClass.enuSpread Then
                                            'The bCondition may have reassigned the option between now and the submitted order signal
                                            Dim oBaseOrder As ITradePlanOrder = oBasePlan.Steps(nStep).Conditions(nCond).Orders()(nOrder)
                                            ' The contract is dropped so the next signal selects
                                            ' its own, while the selection settings come back from
                                            ' the base plan.
                                            .OptionContract = Nothing
                                            .OptionExpiration = oBaseOrder.OptionExpiration
                                            .OptionITM = oBaseOrder.OptionITM
                                            .OptionOffset = oBaseOrder.OptionOffset
                                            .OptionOffsetAmount = oBaseOrder.OptionOffsetAmount
                                            .OptionRoll = oBaseOrder.OptionRoll
                                        End If
                                    End With
                                Next
                            End With
                        Next
                    End With
                Next
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sError)
            ' only to be called once we are sure that we are dealing with an access violation, stack overflow, sharing violation etc.. which clr cant handle
            'also presenting this info to the user would probably aid us in support
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try

    End Sub

    ''' <summary>
    ''' Handles one step per call and recurses while the plan is not completed, so the recursion
    ''' depth grows with the number of satisfied steps. It returns at once if the plan has no steps
    ''' or is already completed.
    ''' </summary>
    Friend Sub ProcessPlan(ByVal oData As CTradePlanData, _
                           ByVal bPlot As Boolean, _
     Optional ByVal oSystemPlot As CSystemPlotBase = Nothing, _
     Optional ByVal oDisplaySettings As INSDisplaySettings = Nothing)

        Dim bConditionSatisfied As Boolean

        'Exit the plan if nothing has been initialized at all
        If oData.oTradePlan.Steps.Count = 0 Then Exit Sub
        If oData.oTradePlan.Completed Then Exit Sub

        'Retrieve the next Step
        oData.oCurrentStep = oData.oTradePlan.Steps(oData.oTradePlan.CurrentStep)

        If Not oData.oCurrentStep.Started Then
            ' StartDate comes from nStartRec, which each satisfied step moves forward to the bar
            ' where its condition hit.
            oData.oCurrentStep.StartDate = oData.oDP.Date(oData.nStartRec)
            oData.oCurrentStep.Started = True
        End If

        'Entry Value may have changed since creation of the strategy order
        COrders.CalcEntryExitPriceForWholePosition(oData.oStrategyOrder, oData.fEntryValue, 0.0F)

        'Get current Position Info
        oData.aoPositions = GetPositionInfo(oData)

        'Check if any condition is met.
        bConditionSatisfied = ProcessConditions(oData)

        'Entry Value may have changed since conditions got satisfied
        If oData.oTradePlan.CurrentStep = 0 Then
            COrders.CalcEntryExitPriceForWholePosition(oData.oStrategyOrder, oData.fEntryValue, 0.0F)
        End If

        If bConditionSatisfied Then
            oData.nPrevStep = oData.oTradePlan.CurrentStep
            oData.oCurrentStep.Completed = True
            oData.oCurrentStep.CompletedDate = oData.oDP.Date(oData.nRec)

            'Check if the last step was completed, if so
            oData.oTradePlan.Completed = (oData.nNextStep = 0)

            'Set the next trade step to be analyzed when called again
            If Not oData.oTradePlan.Completed And oData.nNextStep > oData.oTradePlan.CurrentStep Then
                ' Steps only move forward. A NextStep that is not above CurrentStep leaves
                ' CurrentStep as it is, and the next recursive call works the same step again from
                ' the new start bar.
                oData.oTradePlan.PreviousStep = oData.oTradePlan.CurrentStep
                oData.oTradePlan.CurrentStep = oData.nNextStep
            End If

            If bPlot Then PlotTradeStep(oData, oSystemPlot, oDisplaySettings)

            'Set the new starting point for the search of condition
            oData.nStartRec = oData.nRec

        End If

        ' This path is also reached once the start bar has moved past the end of the data. The
        ' plan is left not Completed here, so ApplyPlan treats the trade as still running rather
        ' than completed by the plan.
        If Not bConditionSatisfied Or oData.nStartRec > oData.nEndRec Then
            If bPlot Then PlotTradeStep(oData, oSystemPlot, oDisplaySettings)

            'Walk through the point and update the necessary data
            If Not oData.oStrategyOrder.sSource Is Nothing Then

                ' With no exit bar or no positive exit price, the trade is forced out at the last
                ' bar. Code 496 is used only if no condition left a final code.
                If oData.oStrategyOrder.nExitRec <= 0 Or oData.oStrategyOrder.fExitValue <= 0 Then
                    'Put back the trade code for the fact that this is completed
                    If oData.nFinalExitCode = 0 Then
                        oData.nFinalExitCode = 496
                        oData.nFinalExitRec = oData.nEndRec
                    End If

                    oData.oStrategyOrder.nExitRec = oData.nEndRec

                    ' for time based use the confirmed Close, for others use the forming price for those charts which do not 'tick like'
                    If Not oData.oDP.Period.TimeBased Then
                        Dim oConfirmedDP As CNSDPBase
                        oConfirmedDP = oData.oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oData.oDP.Period.BasePeriodicity, oData.oDP.Period.BaseCompression)
                        If oConfirmedDP Is Nothing Then Exit Sub
                        oData.oStrategyOrder.fExitValue = oConfirmedDP.Close(oConfirmedDP.NumRec - 1)
                    Else
                        oData.oStrategyOrder.fExitValue = oData.oDP.Close(oData.nEndRec)
                    End If

                    Dim sName As String

                    ' A final code left by a condition gets the pending suffix; the plain
                    ' end-of-data code 496 does not.
                    If oData.nFinalExitCode <> 496 Then
                        sName = SigExitName(oData.nFinalExitCode) & modLocalize.TL(" - Order Pending")
                    Else
                        sName = SigExitName(oData.nFinalExitCode)
                    End If

                    For Each oPos As CTradePlanPosition In oData.colPositions.Values

                        ' Each leg is closed by an order for the negative of its closable
                        ' quantity, valued at the last bar.
                        Dim fValue As Single = GetPositionValue(oPos, oData.oDP, oData.nEndRec, oData.colOptionData)

                        'We exit now, at the end of the data
                        AppendOrder(oData.oStrategyOrder, _
                                    oPos, _
                                    oData.oCurrentCondition, _
                                    -oPos.fClosableQuantity, _
                                    oData.dStopPrice, _
                                    oData.dLimitPrice, _
                                    fValue, _
                                    oData.oStrategyOrder.nExitRec, _
                                    oData.oDP.Date(oData.oStrategyOrder.nExitRec), _
                                    oData.oOTDP.ArrTBO(oData.oStrategyOrder.nExitRec), _
                                    oData.oTradePlan.CurrentStep, _
                                    oPos.nLegID, _
                                    sName, _
                                    oData.tCommissions, _
                                    False, _
                                    oData.oDP.Close(oData.oStrategyOrder.nExitRec), _
                                    oData.nNumPlanOrders)
                    Next

                End If

                For Each oCurrPos As CTradePlanPosition In oData.colPositions.Values
                    ' Stats run from the current start bar to the exit bar. The holding span
                    ' passed in is the TBO difference between those two bars.
                    CalculateTradeStats(oCurrPos, _
                                        oData.nStartRec, _
                                        oData.oStrategyOrder.nExitRec, _
                                        oCurrPos.fLastOrderPrice, _
                                        GetPositionValue(oCurrPos, oData.oDP, oData.nEndRec, oData.colOptionData), _
                                        oData.oOTDP.ArrTBO, _
                                        oData.oDP.ProfitData, _
                                        oData.tCommissions, _
                                        oData.oOTDP.ArrTBO(oData.oStrategyOrder.nExitRec) - oData.oOTDP.ArrTBO(oData.nStartRec), _
                                        oData.nNumBarsPerYear)
                Next

            ElseIf oData.bCancelledEntry Then
                ' A cancelled entry pins the entry, exit and final exit to the timeout bar, so
                ' entry and exit coincide.
                oData.nFinalExitRec = oData.nTimeoutRec
                oData.oStrategyOrder.nEntryRec = oData.nTimeoutRec
                oData.oStrategyOrder.nExitRec = oData.nTimeoutRec
            Else
                ' With no order and no cancellation, everything is pinned to the last bar.
                oData.nFinalExitRec = oData.nEndRec
                oData.oStrategyOrder.nEntryRec = oData.nEndRec
                oData.oStrategyOrder.nExitRec = oData.nEndRec
            End If

            'Close this trade plan entry 
            oData.oTradePlan.Completed = False
            Exit Sub
        End If

        If Not oData.oTradePlan.Completed Then ProcessPlan(oData, bPlot, oSystemPlot, oDisplaySettings)

    End Sub

    ''' <summary>
    ''' Returns the close of a leg at nRec. Option legs are priced from the leg's contract in
    ''' colOptionData, which must hold that leg ID. Symbol legs on charts that are not time based
    ''' use the confirmed series. Pair legs use the first or second pair price on that bar's date.
    ''' Any other order class yields 0.
    ''' </summary>
    Private Function GetPositionValue(ByVal oPosition As CTradePlanPosition, _
                                      ByVal oDP As CNSDPBase, _
                                      ByVal nRec As Int32, _
                                      ByVal colOptionData As SortedList(Of Int32, IOptionContract)) As Single

        If Not oPosition.oSymbolX Is Nothing Then
            Dim oOptionData As IOptionContract = colOptionData.Item(oPosition.nLegID)
            Return oOptionData.HistClose(oDP, nRec)
        ElseIf oPosition.nOrderClass = IOrder.enuOrderClass.enuStockFuture Then
            If Not oDP.Period.TimeBased Then
                Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
                'Map the last of the day to the lower frequency data
                Dim nLowFreqRec As Integer = MoveRecordToLastOfSameDate(oOTDP, nRec)
                ' Only the last record of a date gets a value; earlier records of the same date
                ' return 0.
                If nRec < nLowFreqRec Then Return 0
                Dim nNewRec As Integer = MoveRecordToLastOfSameDate(oOTDP, nRec)
                If nNewRec < 0 Then Return 0
                Dim dDate As Date = oDP.CloseDate(nNewRec)
                Dim oConfirmedDP As CNSDPBase

                oConfirmedDP = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oDP.Period.BasePeriodicity, oDP.Period.BaseCompression)
                If oConfirmedDP Is Nothing Then Exit Function

                ' The last record of the data maps to the last confirmed record; other records are
                ' matched by date.
                If nLowFreqRec = (oDP.NumRec - 1) Then
                    nNewRec = oConfirmedDP.NumRec - 1
                Else
                    nNewRec = oConfirmedDP.FindRecordByDate(dDate)
                End If

                If nNewRec < 0 Then Return 0
                Return oConfirmedDP.Close(nNewRec)
            Else
                Return oDP.Close(nRec)
            End If
        ElseIf oPosition.nOrderClass = IOrder.enuOrderClass.enuSpreadA Then
            Return oDP.PairPrice1(enuPrice.enuClose, oDP.Date(nRec))
        ElseIf oPosition.nOrderClass = IOrder.enuOrderClass.enuSpreadB Then
            Return oDP.PairPrice2(enuPrice.enuClose, oDP.Date(nRec))
        End If

    End Function


    Private Function GetPositionValueOfLastFilledOrder(ByVal colPositions As SortedList(Of Integer, CTradePlanPosition), _
                                                       ByVal oOrder As COrderStrategy, _
                                                       ByVal nStep As Integer) As Double

        Dim dblInvestedValue As Double

        dblInvestedValue = 0

        Dim afClosableQuantity()() As Single

        COrders.GetClosableQuantityForEachLegPerStep(oOrder.aoOrderTradePlan, afClosableQuantity)

        Dim nLeg As Int32

        For Each oCurrPos As CTradePlanPosition In colPositions.Values
            nLeg = oCurrPos.nLegID
            If nStep = 0 Then
                dblInvestedValue += afClosableQuantity(nStep)(nLeg) * oCurrPos.fLastOrderPrice
            Else
                dblInvestedValue += (afClosableQuantity(nStep)(nLeg) - afClosableQuantity(nStep - 1)(nLeg)) * oCurrPos.fLastOrderPrice
            End If
        Next

        Return Math.Abs(dblInvestedValue)

    End Function

#End Region

#Region " Private Interface (Condition model) "

    ''' <summary>
    ''' Clears the per-call exit state, picks at most one of the virtual and order conditions, runs
    ''' its orders and reports whether it was satisfied. bAnyOpenPosition is only ever set here,
    ''' never cleared.
    ''' </summary>
    Private Function ProcessConditions(ByVal oData As CTradePlanData) As Boolean
        Dim oOrderCondition As ITradeCondition
        Dim oVirtualCondition As ITradeCondition

        Dim dblPriceDiff As Double
        Dim dblPriceAtVirtualRec As Double
        Dim oCurrPos As CTradePlanPosition

        oData.oCurrentCondition = Nothing

        oData.nVirtualExecutedRec = 0
        oData.nVirtualExitCode = 0

        oData.nFinalExitRec = 0
        oData.nFinalExitCode = 0

        For Each oCurrPos In oData.colPositions.Values
            If Math.Abs(oCurrPos.fClosableQuantity) > 0 Then
                oData.bAnyOpenPosition = True
                Exit For
            End If
        Next

        oVirtualCondition = TestVirtualConditions(oData)
        oOrderCondition = TestOrderConditions(oData)

        'Knowing that the Plan has no default, then by definition, it will be ok to always find a condition to the exit
        ' If there is no data in the condition, we don't apply it.

        'Now handle the priority: Take the Virtual Condition or Order condition depending on which comes first
        If Not oVirtualCondition Is Nothing And Not oOrderCondition Is Nothing Then

            'Get the date difference between the virtual condition and the placement of the order
            If oData.nVirtualExecutedRec = oData.nOrderExecutedRec And oData.dCurrentVirtualLevel > 0 And oData.dCurrentOrderLevel > 0 Then
                dblPriceAtVirtualRec = oData.oDP.Open(oData.nVirtualExecutedRec)
                dblPriceDiff = Math.Abs(oData.dCurrentVirtualLevel - dblPriceAtVirtualRec)

                ' Both conditions hit on the same bar with positive levels, so the one whose level
                ' is nearer that bar's open wins, and a tie goes to the order condition. Example:
                ' with an open of 100, a virtual level of 98 and an order level of 101, the
                ' distances are 2 against 1, so the order condition is kept.
                If dblPriceDiff < Math.Abs(oData.dCurrentOrderLevel - dblPriceAtVirtualRec) Then
                    oOrderCondition = Nothing
                Else
                    oVirtualCondition = Nothing
                End If
            ElseIf oData.nVirtualExecutedRec < oData.nOrderExecutedRec Then
                ' Otherwise the earlier bar wins. On the same bar without two positive levels, the
                ' order condition is kept.
                oOrderCondition = Nothing
            Else
                oVirtualCondition = Nothing
            End If

        End If

        'Apply the priority
        If Not oVirtualCondition Is Nothing Then
            oData.oCurrentCondition = oVirtualCondition
            oData.dMarketStopPrice = oData.dCurrentVirtualLevel

            'The plan exits the trade
            oData.nFinalExitRec = oData.nVirtualExecutedRec
            oData.nFinalExitCode = oData.nVirtualExitCode

            ' A virtual condition moves the current bar to where it fired, while an order
            ' condition keeps the step's start bar.
            oData.nRec = oData.nVirtualExecutedRec
            oData.nPlotEndRec = oData.nVirtualExecutedRec
        ElseIf Not oOrderCondition Is Nothing Then
            oData.oCurrentCondition = oOrderCondition
            oData.nRec = oData.nStartRec
            oData.nVirtualExecutedRec = oData.nOrderExecutedRec
            oData.nPlotEndRec = oData.nVirtualExecutedRec
        Else
            oData.nPlotEndRec = oData.nEndRec
        End If

        'Do not allow a mark to be hit by the current call (Return)
        If Not oData.oCurrentCondition Is Nothing Then

            'Take care of closing out the order so that it re-enters (clearing any mark defined in the trade plan
            If oData.oCurrentCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder AndAlso _
               oData.oCurrentCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop Then
                ' A stop condition met before any plan order exists drops the final exit code.
                If oData.oStrategyOrder.aoOrderTradePlan Is Nothing OrElse oData.oStrategyOrder.aoOrderTradePlan.Length <= 0 Then
                    oData.nFinalExitCode = 0
                End If
            End If

            If oData.oCurrentCondition.ConditionType = ITradeCondition.enuConditionType.enuOrder OrElse _
            oData.oCurrentCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                If oData.oCurrentCondition.VirtualType = ITradeCondition.enuVirtualType.enuStop Then
                    oData.sCondition = CType(oData.oCurrentCondition.Stop, CPlottableBase).ShortName
                ElseIf oData.oCurrentCondition.VirtualType = ITradeCondition.enuVirtualType.enuVBA Then
                    oData.sCondition = "VBA"
                End If
            End If

            'Jan 9, 2009 - we apply orders even if there are multiple conditions.
            'It was not done in the original app (incorrectly, and since this was a side effect that we decided not to be an easter egg).
            'As a result, since there were multiple conditions, both got satisfied - but the vbFalse of the order neutralised when there were multiple conditions
            ProcessOrders(oData)

            If oData.oCurrentCondition.Satisfied Then

                oData.nNextStep = oData.oCurrentCondition.NextStep
                ' If the last step is reached before any order set the source, the entry never
                ' happened and is cancelled at the current bar.
                If oData.nNextStep = 0 And oData.oStrategyOrder.sSource Is Nothing Then
                    oData.oStrategyOrder.nEntryRec = oData.nRec
                    oData.bCancelledEntry = True
                ElseIf oData.oCurrentCondition.ConditionType = ITradeCondition.enuConditionType.enuBoth Then
                    ' A step condition moves on to its executed bar, and as the last step it also
                    ' sets the exit bar.
                    oData.nRec = oData.nVirtualExecutedRec
                    If oData.nNextStep = 0 Then oData.oStrategyOrder.nExitRec = oData.nVirtualExecutedRec
                End If

                Return True
            End If

        End If

        Return False

    End Function

#End Region

End Class
