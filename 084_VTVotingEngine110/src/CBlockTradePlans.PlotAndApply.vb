' Plots trade-plan executions for a voting strategy and turns entry signals into trade-plan
' orders. Plot finds the child signal set whose UniqueID matches the strategy file name. It then
' walks the voted orders whose exit falls in the visible range, builds one CTradePlanData per
' order from the long or short plan, hands it to ProcessPlan and then calls ResetPlan. ApplyPlan
' scans a signal array as a small state machine: an entry bit sets a pending state, the same bar
' is revisited, and a direction-specific ApplyPlan fills the order. Accepted orders are counted
' and the arrays trimmed before CalculateTradePlanOrders. GetStops runs that scan from one record
' to the last bar, using MechanicalExits to decide whether mechanical exits apply.
Imports ZenveLor
Imports VTStops110
Imports VelnoMex
Imports VTGeneticAlgorithmSolver110
Imports VTNeuralNetworkSolver110
Imports VTLanguage110
Imports VTGraphs110
Imports System.IO

Partial Public Class CBlockTradePlans
    Inherits CStrategyBlockBase
    Implements System.Runtime.Serialization.ISerializable

    ' Strategy - These variables must be saved in serialization


    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)

        ' Filled by FilterNativeException inside the Catch filter and appended to the logged stack
        ' text.
        Dim sError As String = String.Empty

        Try

            Dim anLongScore() As Short
            Dim anLongSigRec() As Integer
            Dim anShortScore() As Short
            Dim anShortSigRec() As Integer
            Dim oStrategyOrder As COrderStrategy()
            Dim nNumLongSig As Integer
            Dim oPosition As CTradePlanData

            Dim oChildSignals As CVotingSignalsBase
            Dim oVoteLine As CVotingSignals
            Dim nCount As Integer
            Dim oOrder As COrderStrategy
            Dim oOTDP As COTDPBase
            Dim sStrategyName As String
            ' Commissions are taken once from the settings and attached to every position built
            ' below.
            Dim tCommissions As TypeTradeCommissions = tSettings.tCommissions

            ' Nothing is plotted until a template has been marked valid.
            If mbTemplateValid = False Then Exit Sub
            If oPlot.PlotType <> enuPlotType.enuPlotTypeStops Then Exit Sub     ' Calling the Plot function with a non Zigzag Plot Type - Should be exactly 4

            ' The strategy file name without folder or extension identifies the matching child
            ' signal set, so "Trend.xml" gives "Trend".
            sStrategyName = Path.GetFileNameWithoutExtension(msStrategyPath)

            ' With more than one child, the child whose UniqueID equals the strategy name supplies
            ' the signals. If several match, the last one wins; if none match, oChildSignals stays
            ' Nothing and Plot leaves at the check below. With one or no children, the parent's
            ' own GetSignals is used.
            If oSignals.NumChildSignals > 1 Then
                ' Get the signals with this StrategyID
                For nCount = 0 To oSignals.NumChildSignals - 1
                    If oSignals.ChildSignals(nCount).UniqueID = sStrategyName Then
                        oChildSignals = oSignals.ChildSignals(nCount).GetSignals(sUniqueID)
                    End If
                Next nCount
            Else
                oChildSignals = oSignals.GetSignals(sUniqueID)
            End If
            If oChildSignals Is Nothing Then Exit Sub

            ' The signals must be the concrete CVotingSignals type to read voted signals and
            ' orders.
            oVoteLine = CType(oChildSignals, CVotingSignals)

            ' The score arrays passed here are later attached to every position so the entry order
            ' limit can use them.
            nNumLongSig = oVoteLine.VotedSignals(nPeriodicity, nCompression, anLongSigRec, anShortSigRec, anLongScore, anShortScore)
            ' GetOrders supplies the voted orders; if it yields Nothing there is nothing to plot.
            oVoteLine.GetOrders(nPeriodicity, nCompression, oStrategyOrder)
            If oStrategyOrder Is Nothing Then Exit Sub

            ' The data provider is treated as COTDPBase for the trade period and for option plan
            ' searches.
            oOTDP = CType(oDP, COTDPBase)

            For Each oOrder In oStrategyOrder
                ' Only orders whose exit record lies in the visible window and whose entry and
                ' exit both executed are drawn. With nStartRec = 100 and nNumRec = 50, exits at
                ' records 100 through 149 qualify.
                If oOrder.nExitRec >= nStartRec And oOrder.nExitRec <= (nStartRec + nNumRec - 1) AndAlso oOrder.nEntryExecution <> 0 And oOrder.nExitExecution <> 0 Then

                    ' Longs - Create a new trade with these plans after the exit is executed
                    oPosition = New CTradePlanData
                    ' The base template supplies the untouched plan for this direction; ResetPlan
                    ' uses it afterwards.
                    If oOrder.bLong = True Then
                        oPosition.oBasePlan = moBaseTemplate.LongPlan
                    Else
                        oPosition.oBasePlan = moBaseTemplate.ShortPlan
                    End If
                    ' A missing base plan for either side ends the whole plotting loop, not just
                    ' this order.
                    If oPosition.oBasePlan Is Nothing Then Exit Sub

                    ' Create a new plan based on the template - IMPORTANT base on the template, not the base plan so 0 does not get multipled
                    ' Create a new trade plan here for the long
                    If oPosition.oBasePlan.TemplateTarget = ITradePlanTemplate.enuTemplateTarget.enuOptions AndAlso oPosition.oBasePlan.OptionSearchSettings.SearchOptionSpace = True Then

                        ' For option templates that search the option space, the plan is found at
                        ' the order's signal entry record with a value of 100 and both flags
                        ' False.
                        oPosition.oTradePlan = moTradePlanMgr.FindOptionPlan(moBaseTemplate, oOTDP, oOrder.nSigEntryRec, oOrder.bLong, 100, False, False)

                    Else

                        If oOrder.bLong = True Then
                            ' Otherwise the working template's plan for this direction is used,
                            ' and ResetPlan later receives it together with the base plan.
                            oPosition.oTradePlan = moTemplate.LongPlan
                        Else
                            oPosition.oTradePlan = moTemplate.ShortPlan
                        End If

                    End If

                    ' Spread templates turn the plan into a spread plan, then scale it by the
                    ' second pair weight at the signal entry record.
                    If moTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuSpreads Then
                        moTradePlanMgr.CreateSpreadPlan(oPosition.oTradePlan, False)
                        oPosition.oTradePlan.ApplySpreadRatio(oDP.PairWeight2(oOrder.nSigEntryRec))
                    End If
                    ' Plotting always uses a quantity of one.
                    oPosition.oTradePlan.InitialQuantity = 1

                    ' The scores are needed to determine the entry order limit
                    oPosition.oStrategyOrder = New COrderStrategy ' Create a dummy order
                    ' Positions and option contracts are kept in fresh integer-keyed collections
                    ' for each order, so nothing carries over between orders.
                    oPosition.colPositions = New SortedList(Of Integer, CTradePlanPosition)

                    oPosition.colOptionData = New SortedList(Of Integer, IOptionContract)
                    oPosition.oDP = oDP
                    oPosition.oOTDP = oOTDP
                    ' The walk starts at the order's signal entry record and ends at its exit
                    ' record; nRec is the cursor and begins at the start record.
                    oPosition.nSigRec = oOrder.nSigEntryRec
                    oPosition.nStartRec = oOrder.nSigEntryRec
                    oPosition.nRec = oPosition.nStartRec
                    oPosition.nEndRec = oOrder.nExitRec
                    oPosition.anLongScore = anLongScore
                    oPosition.anShortScore = anShortScore
                    oPosition.tCommissions = tCommissions
                    ' Bars per year come from the trade period of the COTDPBase provider.
                    oPosition.nNumBarsPerYear = oOTDP.TradePeriodPC.NumBarsPerYear
                    oPosition.sStrategyName = sStrategyName
                    oPosition.sUniqueID = sUniqueID
                    ' Read after any spread conversion, so the leg ID reflects the final plan.
                    oPosition.nUnderlyerLegID = oPosition.oTradePlan.UnderlyerLegID()
                    ' In Visual Basic the bound 10 gives eleven slots, indices 0 through 10.
                    oPosition.oStrategyOrder.aoOrderTradePlan = New COrderTradePlan(10) {}  ' Allocate an array

                    ' Every field set above must be in place before ProcessPlan is called, since
                    ' the position is its only per-order input besides the plot and display
                    ' settings.
                    ProcessPlan(oPosition, True, oPlot, oDisplaySettings)

                    ' Reset the trade plans with the old trade plan
                    ResetPlan(oPosition.oTradePlan, oPosition.oBasePlan)

                    ' Cleared so each qualifying order starts from a new CTradePlanData.
                    oPosition = Nothing

                End If
            Next oOrder

            Exit Sub

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError) = True
            ' The filter catches only exceptions for which FilterNativeException returns True; any
            ' other exception propagates to the caller.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' The override does no work: the Try body is empty, so oStopInfo is left as given.
    ''' </summary>
    Public Overrides Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oStopInfo As CStopInfoBase)

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Track clicks are ignored; the Try body is empty.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' A left click without Shift opens the assistant, and a left click with Shift runs the vote
    ''' probe. Any other button or modifier combination does nothing.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)

        Dim sError As String = String.Empty

        Try

            ' Assistant

            If nButton = 1 And nShift = 0 Then     ' Left Button
                DoAssistant(oDP, oResult)
                Exit Sub
            End If

            ' Probe
            If nButton = 1 And nShift = 1 Then     ' Left Button while holding down the shift key
                DoVoteProbe(oDP, oSignals, lRec)
                Exit Sub
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try


    End Sub
    ''' <summary>
    ''' Returns False when any condition in any step of either base plan carries a
    ''' CStops_NextPivotPoint stop. Returns True when there is no base template or no such stop. If
    ''' an exception is caught, the function ends without a Return and yields the Boolean default,
    ''' False.
    ''' </summary>
    Public Overrides Function MechanicalExits() As Boolean

        Dim sError As String = String.Empty

        Try

            ' If the block has a target, then a non compatible stop is incompatible
            If moBaseTemplate IsNot Nothing Then

                ' Determine if any stop is the next pivot point - the base plan should have the same type of stop, so just check one direction
                For Each oStep As ITradeStep In moBaseTemplate.LongPlan.Steps
                    For Each oCondition As ITradeCondition In oStep.Conditions
                        If oCondition.Stop IsNot Nothing Then
                            If TypeOf (oCondition.Stop) Is CStops_NextPivotPoint Then
                                Return False ' Can't use mechanical exits with next pivot point
                            End If
                        End If
                    Next oCondition
                Next oStep

                ' The short plan is scanned in the same way as the long plan above.
                For Each oStep As ITradeStep In moBaseTemplate.ShortPlan.Steps
                    For Each oCondition As ITradeCondition In oStep.Conditions
                        If oCondition.Stop IsNot Nothing Then
                            If TypeOf (oCondition.Stop) Is CStops_NextPivotPoint Then
                                Return False ' Can't use mechanical exits with next pivot point
                            End If
                        End If
                    Next oCondition
                Next oStep

            End If

            Return True

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Function
    ' File functions
    Friend Shared Function BlockName() As String
        ' Shared, so the block name can be read without an instance.
        Return BLOCK_NAME
    End Function
    ''' <summary>
    ''' Only the getter is wrapped in error handling; the setter assigns directly.
    ''' </summary>
    Public Property OneOrderOnly() As Boolean

        Get

            Dim sError As String = String.Empty

            Try

                Return mbOneOrderOnly

            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError) = True
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbOneOrderOnly = Value
        End Set

    End Property
    ''' <summary>
    ''' Writes the entry type as an integer under TradePlanExecution/EnterTrades, then the settings
    ''' date and a fixed strategy version text under General.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)

        oIni.SaveData("TradePlanExecution", "EnterTrades", CInt(mnEntryType))

        oIni.SaveData("General", "SettingsDate", mdSettingsDate)

        oIni.SaveData("General", "StrategyVersion", "2016 PR3D")

    End Sub
    ''' <summary>
    ''' Exposes the base template that Plot and MechanicalExits read their untouched plans from.
    ''' </summary>
    Friend Property BaseTemplate() As ITradePlanTemplate

        Get
            Return moBaseTemplate
        End Get
        Set(ByVal Value As ITradePlanTemplate)
            moBaseTemplate = Value
        End Set

    End Property
    ''' <summary>
    ''' oDP and oResult are not passed on; the dialog only receives a title built from msUniqueID
    ''' and the oscillator system class.
    ''' </summary>
    Public Sub DoAssistant(ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase)

        Dim sError As String = String.Empty

        Try

            Dim frmSystem As FrmSystemAssistant

            Dim sAssistantTitle As String = "Assistant for " & msUniqueID

            frmSystem = New FrmSystemAssistant(sAssistantTitle, Nothing, msUniqueID, "", "", "", "", False, enuSystemClass.enuSystemClassOscillator)

            ' The dialog is shown modally, and ShowDialog forms are not disposed on close, so
            ' Dispose is called explicitly.
            frmSystem.ShowDialog()
            frmSystem.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' The probe does no work; the Try body is empty.
    ''' </summary>
    Public Sub DoVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer)

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError) = True
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

    ''' <summary>
    ''' Computes orders for an open position from nRec to the last bar using the working template.
    ''' nNumSig of 1 sizes the order array to one slot, scores and exit signals are omitted, and
    ''' only the first accepted order is kept. With NumRec = 500 and nRec = 480, records 480 through
    ''' 499 are scanned.
    ''' </summary>
    Friend Sub GetStops(ByVal oDP As CNSDPBase, ByVal anSig() As Integer, ByVal nRec As Integer, ByVal oSymbol As INSSymbol, ByVal tSettings As TypeAnalyzeSettings, ByVal sUniqueID As String, ByVal sStrategyName As String, ByVal nEntryType As ITradePlan.enuEntryType, ByRef aoOrders() As COrderStrategy)

        ' Get the trades for this system in open position but without any exits - the current Stop information if no exit occurs for the current day

        ' Block is no trade plans - get the optimal from the open trades
        Dim oOTDP As COTDPBase

        ' If there is no data then exit
        If oDP.NumRec = 0 Then Exit Sub

        ' No error handling wraps this method, so any exception from the cast or from ApplyPlan
        ' reaches the caller.
        oOTDP = CType(oDP, COTDPBase)

        ApplyPlan(oDP, oOTDP, oOTDP.ArrTBO, oOTDP.ArrClose, oOTDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, Nothing, Nothing, anSig, Nothing, 1, aoOrders, nRec, oDP.NumRec - 1, MechanicalExits(), True, moTemplate, sUniqueID, sStrategyName, nEntryType)

    End Sub

    ''' <summary>
    ''' This overload fills in the remaining arguments from members: moTemplate, msUniqueID,
    ''' msStrategyDisplayName and mnEntryType, with bOneOrderOnly always True.
    ''' </summary>
    Friend Function ApplyPlan(ByVal oDP As CNSDPBase, ByVal oOTDP As COTDPBase, ByVal anTBO() As Integer, ByVal afClose() As Single, ByVal nNumBarsPerYear As Integer, ByVal tCommissions As TypeTradeCommissions, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef anSig() As Integer, ByVal anExitSig() As Integer, ByVal nNumSig As Integer, ByRef aoOrders() As COrderStrategy, ByVal nBeg As Integer, ByVal nEnd As Integer, ByVal bMechanicalExits As Boolean) As Integer

        ' Calculations for a trade plan strategy
        '---------------------------------------

        Return ApplyPlan(oDP, oOTDP, anTBO, afClose, nNumBarsPerYear, tCommissions, anLongScore, anShortScore, anSig, anExitSig, nNumSig, aoOrders, nBeg, nEnd, bMechanicalExits, True, moTemplate, msUniqueID, msStrategyDisplayName, mnEntryType)

    End Function

    ''' <summary>
    ''' Scans anSig from nBeg to nEnd and returns the number of accepted orders. aoOrders is
    ''' reallocated, so its previous contents are lost. anSig is modified in place, because rejected
    ''' or pre-history entry bits are cleared.
    ''' </summary>
    Friend Function ApplyPlan(ByVal oDP As CNSDPBase, ByVal oOTDP As COTDPBase, ByVal anTBO() As Integer, ByVal afClose() As Single, ByVal nNumBarsPerYear As Integer, ByVal tCommissions As TypeTradeCommissions, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByRef anSig() As Integer, ByVal anExitSig() As Integer, ByVal nNumSig As Integer, ByRef aoOrders() As COrderStrategy, ByVal nBeg As Integer, ByVal nEnd As Integer, ByVal bMechanicalExits As Boolean, ByVal bOneOrderOnly As Boolean, ByVal oTemplate As ITradePlanTemplate, ByVal sUniqueID As String, ByVal sStrategyName As String, ByVal nEntryType As ITradePlan.enuEntryType) As Integer

        ' Calculations for a trade plan strategy
        '---------------------------------------

        Dim oState As enuSignalState
        Dim nOrderCount As Integer = 0
        Dim afLongRiskReward() As Single
        Dim afShortRiskReward() As Single
        Dim nRec As Integer

        ' nNumSig is the order capacity: with nNumSig = 3, orders and risk/reward values occupy
        ' indices 0 to 2.
        ReDim aoOrders(nNumSig - 1)
        ReDim afLongRiskReward(nNumSig - 1)
        ReDim afShortRiskReward(nNumSig - 1)

        ' Check the start and end dates if they are using a template
        If oTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions Then
            For nRec = nBeg To nEnd
                If oDP.Date(nRec) >= oDP.OptionData.HistoryStartDate Then
                    Exit For
                Else
                    anSig(nRec) = 0
                    nBeg = nRec + 1
                End If
            Next nRec
        End If

        ' For periods that are not time based, signals before the first bar of the
        ' base-periodicity provider are cleared in the same way, so entries start only where that
        ' data exists.
        If oDP.Period.TimeBased = False Then

            Dim oDailyDP As CNSDPBase

            oDailyDP = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, oDP.Period.BasePeriodicity, oDP.Period.BaseCompression)

            ' When the base provider is missing or empty, no trimming is done.
            If oDailyDP IsNot Nothing Then
                If oDailyDP.NumRec > 0 Then

                    For nRec = nBeg To nEnd
                        If oDP.Date(nRec) >= oDailyDP.Date(0) Then
                            Exit For
                        Else
                            anSig(nRec) = 0
                            nBeg = nRec + 1
                        End If
                    Next nRec

                End If
            End If

        End If

        Dim bOrderFound As Boolean

        ' Bit 1 of a signal marks a long entry and bit 2 a short entry. The long test comes first,
        ' so a value of 3 is taken as long. An entry rejected by IsValidEntry has its bit removed
        ' from anSig.
        For nRec = nBeg To nEnd
            Select Case oState
                Case enuSignalState.None
                    If (anSig(nRec) And 1) Then     ' Long entry
                        If IsValidEntry(True, anSig(nRec), nEntryType) = True Then
                            oState = enuSignalState.PendingLong
                            ' Decrementing the loop variable makes Next return to the same bar in
                            ' the pending state. A long entry at record 120 sets nRec to 119, Next
                            ' moves back to 120, and PendingLong then processes bar 120.
                            nRec = nRec - 1 ' The code does not process the bar
                            ' The order object is created in the next free slot before the
                            ' direction-specific ApplyPlan fills it.
                            aoOrders(nOrderCount) = New COrderStrategy
                        Else
                            anSig(nRec) = anSig(nRec) And Not 1
                        End If
                    ElseIf (anSig(nRec) And 2) Then     ' Short entry
                        If IsValidEntry(False, anSig(nRec), nEntryType) Then
                            oState = enuSignalState.PendingShort
                            nRec = nRec - 1 ' The code does not process the bar
                            aoOrders(nOrderCount) = New COrderStrategy
                        Else
                            anSig(nRec) = anSig(nRec) And Not 2
                        End If
                    End If

                Case enuSignalState.PendingLong
                    ' The direction-specific overload receives this order slot and its risk/reward
                    ' slots; a True result makes the order a candidate.
                    If ApplyPlan(True, oDP, oOTDP, anTBO, anLongScore, anShortScore, anSig, nRec, nEnd, nRec, sStrategyName, tCommissions, aoOrders(nOrderCount), nNumBarsPerYear, bMechanicalExits, oTemplate, sUniqueID, afLongRiskReward(nOrderCount), afShortRiskReward(nOrderCount)) = True Then
                        bOrderFound = True
                        ' For periods that are not time based, a candidate is rejected when its
                        ' first trade-plan date is later than its last. It is also rejected when
                        ' it starts on or before the last date of the previously accepted order. A
                        ' rejected order leaves nOrderCount unchanged, so its slot is overwritten
                        ' by the next entry.
                        If oDP.Period.TimeBased = False Then
                            ' If the dates are out of sync, then skip the trade - The system assumes that each day in an order has 1 day on the input period in a legal plan
                            If nOrderCount >= 0 AndAlso aoOrders(nOrderCount).aoOrderTradePlan IsNot Nothing AndAlso aoOrders(nOrderCount).aoOrderTradePlan.Length > 1 Then
                                If aoOrders(nOrderCount).aoOrderTradePlan(0).dDate > aoOrders(nOrderCount).aoOrderTradePlan(aoOrders(nOrderCount).aoOrderTradePlan.Length - 1).dDate Then
                                    bOrderFound = False ' The Order starts and exits on the same day
                                ElseIf nOrderCount > 0 AndAlso aoOrders(nOrderCount - 1).aoOrderTradePlan IsNot Nothing AndAlso aoOrders(nOrderCount - 1).aoOrderTradePlan.Length > 1 Then
                                    If aoOrders(nOrderCount).aoOrderTradePlan(0).dDate <= aoOrders(nOrderCount - 1).aoOrderTradePlan(aoOrders(nOrderCount - 1).aoOrderTradePlan.Length - 1).dDate Then
                                        bOrderFound = False ' The first trade in the current order is on the same day as the last
                                    End If
                                End If
                            End If
                        End If
                        If bOrderFound = True Then
                            nOrderCount = nOrderCount + 1
                            ' With bOneOrderOnly the scan stops after the first accepted order.
                            If bOneOrderOnly Then
                                Exit For
                            End If
                        End If
                    End If
                    ' The state returns to None whatever the outcome, and scanning resumes at the
                    ' following bar.
                    oState = enuSignalState.None

                Case enuSignalState.PendingShort
                    ' Same flow as the long branch, with the direction set to False.
                    If ApplyPlan(False, oDP, oOTDP, anTBO, anLongScore, anShortScore, anSig, nRec, nEnd, nRec, sStrategyName, tCommissions, aoOrders(nOrderCount), nNumBarsPerYear, bMechanicalExits, oTemplate, sUniqueID, afLongRiskReward(nOrderCount), afShortRiskReward(nOrderCount)) = True Then
                        bOrderFound = True
                        If oDP.Period.TimeBased = False Then
                            ' If the dates are out of sync, then skip the trade - The system assumes that each day in an order has 1 day on the input period in a legal plan
                            If nOrderCount >= 0 AndAlso aoOrders(nOrderCount).aoOrderTradePlan IsNot Nothing AndAlso aoOrders(nOrderCount).aoOrderTradePlan.Length > 1 Then
                                If aoOrders(nOrderCount).aoOrderTradePlan(0).dDate > aoOrders(nOrderCount).aoOrderTradePlan(aoOrders(nOrderCount).aoOrderTradePlan.Length - 1).dDate Then
                                    bOrderFound = False ' The Order starts and exits on the same day
                                ElseIf nOrderCount > 0 AndAlso aoOrders(nOrderCount - 1).aoOrderTradePlan IsNot Nothing AndAlso aoOrders(nOrderCount - 1).aoOrderTradePlan.Length > 1 Then
                                    If aoOrders(nOrderCount).aoOrderTradePlan(0).dDate <= aoOrders(nOrderCount - 1).aoOrderTradePlan(aoOrders(nOrderCount - 1).aoOrderTradePlan.Length - 1).dDate Then
                                        bOrderFound = False ' The first trade in the current order is on the same day as the last
                                    End If
                                End If
                            End If
                        End If
                        If bOrderFound = True Then
                            nOrderCount = nOrderCount + 1
                            If bOneOrderOnly Then
                                Exit For
                            End If
                        End If
                    End If
                    oState = enuSignalState.None
            End Select

        Next nRec

        ' Arrays are trimmed to the accepted count: with nNumSig = 5 and two accepted orders, each
        ' keeps length 2. With none accepted, the upper bound -1 leaves them empty.
        If nOrderCount <> nNumSig Then
            ReDim Preserve aoOrders(nOrderCount - 1)
            ReDim Preserve afLongRiskReward(nOrderCount - 1)
            ReDim Preserve afShortRiskReward(nOrderCount - 1)
        End If

        ' CalculateTradePlanOrders runs only when at least one order was accepted, using the
        ' trimmed arrays and the profit data.
        If nOrderCount > 0 Then
            CalculateTradePlanOrders(anTBO, nNumBarsPerYear, oDP.ProfitData, aoOrders, afLongRiskReward, afShortRiskReward, nOrderCount)
        End If

        Return nOrderCount


    End Function



End Class
