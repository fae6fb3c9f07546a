' Exposes a strategy block's long and short trade plans as nested parameter lists, writes edited
' values back, loads the block from a strategy file, and runs the plan against voted signals.
' GetParameterList builds a tree keyed "Long" and "Short", or "Both", then "Step n", "Condition
' n", "Order n" and the stop name, whose leaves hold parameter types. SetParameters walks a tree
' of the same shape holding values, stores cloned plans in moBaseTemplate, saves it and refreshes
' moTemplate. Analyze relies on state that SetBlocks sets: moBaseTemplate, moTemplate and
' mbTemplateValid. While either template is missing or invalid, it emits an empty vote line and no
' orders. Otherwise it gathers the block's voted signals and those of its child screens, passes
' them to ApplyPlan and records the resulting vote line and orders.
Imports ZenveLor
Imports VTLanguage110.CLanguage
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports VelnoMex.CIni
Imports VTReportingEngine110.CReportProperty

Partial Public Class CBlockTradePlans
    Inherits CStrategyBlockBase

    ''' <summary>
    ''' Builds the parameter-type tree for the plans. Every level uses a case-insensitive
    ''' SortedList, so a later lookup of "step 1" matches "Step 1". Numbering is one-based, while
    ''' the plan collections are zero-based. SortedList.Add rejects duplicate keys, so each name
    ''' added within one list must be distinct or the Add throws. This includes a stop's parameter
    ''' names, which sit beside UseClosePrice and Unit.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Dim sSource As String = String.Empty
        Try

            Dim oPlan As ITradePlan
            Dim oStep As ITradeStep
            Dim iPlan As Integer
            Dim iStep As Integer
            Dim iCondition As Integer
            Dim iOrder As Integer
            Dim iStop As Integer
            Dim bOnePlan As Boolean
            Dim colStep As SortedList
            Dim colCondition As SortedList
            Dim colOrder As SortedList
            Dim colStop As SortedList
            Dim oCondition As ITradeCondition
            Dim oStop As IZalviRo

            oPlan = moTradePlanMgr.CloneTradePlan(moBaseTemplate.ShortPlan)
            oPlan.SetPlanDirection((ZenveLor.IOrder.enuOrderAction.enuBuy))

            ' When CopyLong is set, the long plan stands for both directions: one "Both" entry is
            ' built from LongPlan and the loop leaves after its first pass. Otherwise pass 0 adds
            ' "Long" and pass 1 adds "Short", each from a clone of the matching plan.
            bOnePlan = moBaseTemplate.CopyLong

            For iPlan = 0 To 1

                ' A fresh step list is made for each pass and attached to colList under the
                ' direction key chosen below.
                colStep = New SortedList(New CaseInsensitiveComparer)
                If bOnePlan Then
                    colList.Add("Both", colStep)
                    oPlan = moTradePlanMgr.CloneTradePlan(moBaseTemplate.LongPlan)
                Else
                    If iPlan = 0 Then
                        colList.Add("Long", colStep)
                        oPlan = moTradePlanMgr.CloneTradePlan(moBaseTemplate.LongPlan)
                    End If
                End If
                If iPlan = 1 Then
                    colList.Add("Short", colStep)
                    oPlan = moTradePlanMgr.CloneTradePlan(moBaseTemplate.ShortPlan)
                End If

                ' This leaves the whole method, not just this pass. If the long plan is missing,
                ' the "Long" or "Both" entry already added stays empty and no "Short" entry is
                ' built.
                If oPlan Is Nothing Then Exit Sub

                'Plan = step parameters.
                For iStep = 0 To oPlan.Steps.Count - 1

                    colCondition = New SortedList(New CaseInsensitiveComparer)
                    ' Each step maps to a list holding its own QuantityPercent type plus one
                    ' "Condition n" sublist per condition. For example, a plan with two steps
                    ' yields "Step 1" and "Step 2".
                    colStep.Add("Step " & iStep + 1, colCondition)

                    oStep = oPlan.Steps(iStep)
                    colCondition.Add("QuantityPercent", enuParamType.enuParamTypeFloat)

                    'Step = condition parameters.
                    For iCondition = 0 To oStep.Conditions.Count - 1

                        oCondition = oStep.Conditions(iCondition)

                        colOrder = New SortedList(New CaseInsensitiveComparer)
                        colCondition.Add("Condition " & iCondition + 1, colOrder)

                        'Condition = order parameters.
                        For iOrder = 0 To oCondition.Orders.Count - 1
                            colStop = New SortedList(New CaseInsensitiveComparer)
                            colOrder.Add("Order " & iOrder + 1, colStop)

                            ' Every order exposes the same five parameters whatever its kind:
                            ' three floats and two integers.
                            colStop.Add("QuantityPercent", enuParamType.enuParamTypeFloat)
                            colStop.Add("StopLevel", enuParamType.enuParamTypeFloat)
                            colStop.Add("LimitLevel", enuParamType.enuParamTypeFloat)
                            colStop.Add("TimeLimit", enuParamType.enuParamTypeInteger)
                            colStop.Add("ATRPeriods", enuParamType.enuParamTypeInteger)
                        Next

                        'Condition = stop parameters.
                        colStop = New SortedList(New CaseInsensitiveComparer)
                        ' A stop is listed beside the order entries, keyed by its Name. Its list
                        ' holds two fixed settings, then the type the stop reports for each of its
                        ' NumParameters. A condition without a stop gets no entry, and the list
                        ' created just above is dropped.
                        If oCondition.Stop IsNot Nothing Then
                            colOrder.Add(oCondition.Stop.Name, colStop)

                            oStop = oCondition.Stop
                            colStop.Add("UseClosePrice", enuParamType.enuParamTypeBoolean)
                            colStop.Add("Unit", enuParamType.enuParamTypeInteger)
                            For iStop = 0 To oStop.NumParameters - 1
                                colStop.Add(oStop.ParameterName(iStop), oStop.ParameterType(iStop))
                            Next
                        End If
                    Next
                Next

                'Copy long parameters to short and exit.
                If bOnePlan = True Then Exit For
            Next

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            ' The exception filter runs before the stack unwinds and decides whether this handler
            ' catches; when it declines, the exception passes to the caller. The logged text
            ' appends sSource under a native-exception heading.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Applies a value tree shaped like the one GetParameterList returns. Each level is checked
    ''' with Contains before it is read, so a tree that names only some steps, conditions, orders or
    ''' parameters changes only those and leaves the rest as they are. StopLevel and LimitLevel are
    ''' converted with CSng, while TimeLimit and ATRPeriods are converted implicitly on assignment.
    ''' </summary>
    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Dim sSource As String = String.Empty
        Try

            Dim iPlan As Integer
            Dim iStep As Integer
            Dim iCondition As Integer
            Dim iOrder As Integer
            Dim oPlan As ITradePlan
            Dim oStep As ITradeStep
            Dim colStep As SortedList
            Dim colCondition As SortedList
            Dim colOrder As SortedList
            Dim colTPs As SortedList
            Dim oCondition As ITradeCondition
            Dim bBothPlan, bIsLong, bIsShort As Boolean
            Dim nStopIndex As Integer
            Dim oStopInfo As ITradeCondition.TypeStopInfo
            Dim oADO As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)

            ' The top-level keys decide which plans are written. With "Both", pass 0 fills
            ' LongPlan and pass 1 fills ShortPlan from the same values. With "Long" and "Short",
            ' pass 0 uses Long and pass 1 uses Short. With only "Short", pass 0 already handles it
            ' and the loop ends there.
            For iPlan = 0 To 1
                'Get the collection of parameters to set for the plan.
                'This collection is either for both, long only or short only.
                bBothPlan = colList.Contains("Both")
                bIsLong = colList.Contains("Long")
                bIsShort = colList.Contains("Short")

                ' With only "Long", pass 1 matches no branch, so oPlan and colStep keep their
                ' pass-0 values and no plan is stored on that pass.
                If bBothPlan Then
                    'This is the long and short plan.
                    If iPlan = 0 Then oPlan = moBaseTemplate.LongPlan Else oPlan = moBaseTemplate.ShortPlan
                    colStep = colList("Both")
                ElseIf iPlan = 0 And bIsLong Then
                    'This is the long only plan.
                    oPlan = moBaseTemplate.LongPlan : colStep = colList("Long")
                ElseIf bIsShort Then
                    'This is the short only plan.
                    oPlan = moBaseTemplate.ShortPlan : colStep = colList("Short")
                End If

                ' oPlan starts unassigned, so the method returns here before anything is saved in
                ' two cases. One is a colList with none of the three keys; the other is a template
                ' whose chosen plan is Nothing.
                If oPlan Is Nothing Then Exit Sub

                'Set plan = step parameters.
                For iStep = 0 To oPlan.Steps.Count - 1
                    ' Step, condition and order keys are one-based to match GetParameterList, so
                    ' plan index 0 is read from "Step 1", index 1 from "Step 2", and so on.
                    If colStep.Contains("Step " & iStep + 1) Then
                        oStep = oPlan.Steps(iStep)
                        colCondition = colStep("Step " & iStep + 1)
                        'Set step = condition parameters.
                        For iCondition = 0 To oStep.Conditions.Count - 1
                            If colCondition.Contains("Condition " & iCondition + 1) Then
                                oCondition = oStep.Conditions(iCondition)
                                colOrder = colCondition("Condition " & iCondition + 1)
                                'Set condition = order parameters.
                                For iOrder = 0 To oCondition.Orders.Count - 1
                                    If colOrder.Contains("Order " & iOrder + 1) Then
                                        Dim oOrder As ITradePlanOrder = oCondition.Orders(iOrder)
                                        Dim colParams As SortedList = colOrder("Order " & iOrder + 1)
                                        If colParams.Contains("StopLevel") Then oOrder.StopOffset = CSng(colParams("StopLevel"))
                                        If colParams.Contains("LimitLevel") Then oOrder.LimitOffset = CSng(colParams("LimitLevel"))
                                        If colParams.Contains("TimeLimit") Then oOrder.TimeLimit = colParams("TimeLimit")
                                        If colParams.Contains("ATRPeriods") Then oOrder.ATRPeriods = colParams("ATRPeriods")
                                    End If
                                Next
                                'Set condition = stop parameters.
                                If oCondition.Stop IsNot Nothing Then
                                    ' The stop's settings are found under its Name, as in
                                    ' GetParameterList. Each stop parameter present in the tree is
                                    ' matched by name through asParamNames, and its value is
                                    ' written into afParamValues at that same index.
                                    If colOrder.Contains(oCondition.Stop.Name) Then
                                        oStopInfo = oCondition.StopInfo
                                        colTPs = colOrder(oCondition.Stop.Name)
                                        If colTPs.Contains("UseClosePrice") Then oStopInfo.bUseClosePrice = colTPs("UseClosePrice")
                                        If colTPs.Contains("Unit") Then oStopInfo.nUnit = colTPs("Unit")
                                        For nStopIndex = 0 To oStopInfo.nNumParams - 1
                                            If colTPs.Contains(oStopInfo.asParamNames(nStopIndex)) Then
                                                oStopInfo.afParamValues(nStopIndex) = colTPs(oStopInfo.asParamNames(nStopIndex))
                                            End If
                                        Next
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                ' Each plan is stored as a clone made by moTradePlanMgr, in the direction that
                ' this pass handled.
                If bBothPlan Then
                    'Set both plans.
                    If iPlan = 0 Then moBaseTemplate.LongPlan = moTradePlanMgr.CloneTradePlan(oPlan) Else moBaseTemplate.ShortPlan = moTradePlanMgr.CloneTradePlan(oPlan)
                ElseIf iPlan = 0 And bIsLong Then
                    'Set long plan.
                    moBaseTemplate.LongPlan = moTradePlanMgr.CloneTradePlan(oPlan)
                ElseIf bIsShort Then
                    'Set short plan.
                    moBaseTemplate.ShortPlan = moTradePlanMgr.CloneTradePlan(oPlan)
                    ' In the short-only case pass 0 has already written ShortPlan, so the second
                    ' pass is skipped.
                    If iPlan = 0 Then Exit For
                End If
            Next

            'Resave the xml file with new param settings.
            oADO.Open()
            Try
                ' The connection is closed and disposed in Finally, so a failed save still
                ' releases the strategy file.
                SaveTemplateData(oADO, moBaseTemplate, msUniqueID)
            Finally
                oADO.Close()
                oADO.Dispose()
            End Try
            ' moTemplate is rebuilt from the updated base only after the save. If the save throws,
            ' this line is skipped and moTemplate keeps its previous contents.
            moTemplate = moTradePlanMgr.CloneTemplate(moBaseTemplate)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Loads this block's template and settings from a strategy file chosen by nIndex and
    ''' optionally copies the settings into the base strategy file. When asStrategy is Nothing, the
    ''' strategy is sBaseStrategy and the ID comes from asBaseUniqueID. Otherwise both come from
    ''' asStrategy and asUniqueID. Either way nIndex must be within the bounds of the arrays used.
    ''' </summary>
    Public Overrides Sub SetBlocks(
            ByVal sBaseStrategy As String,
            ByVal asBaseUniqueID() As String,
            ByVal asStrategy() As String,
            ByVal asUniqueID() As String,
            ByVal nIndex As Integer,
            ByVal bSaveSettings As Boolean)

        Dim sSource As String = String.Empty
        Try

            Dim sUID As String
            Dim sStrategy As String
            Dim sPath As String
            Dim oADO As CADOConnection
            Dim sSavedUID As String
            Dim oINI As CIni
            Dim nValidationError As ITradePlan.enuValidationError
            Dim sValidationMsg As String

            'Get the current template, plotdefs, TPs from the passed in strategy file.
            If asStrategy Is Nothing Then
                sStrategy = sBaseStrategy
                sUID = asBaseUniqueID(nIndex)
            Else
                sStrategy = asStrategy(nIndex)
                sUID = asUniqueID(nIndex)
            End If
            ' Strategy files sit under the application's Strategies folder with an .ots extension;
            ' a strategy named X resolves to AppPath\Strategies\X.ots.
            sPath = modAppUtils.AppPath & "\Strategies\" & sStrategy & ".ots"

            oADO = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath, "")
            ' LoadTemplateData and CIni below read msUniqueID, so it temporarily holds the UID
            ' being loaded. It is put back at the restore below, before SaveSettings writes under
            ' this block's own ID. The restore also runs when an exception occurs between the
            ' swap and the restore.
            sSavedUID = msUniqueID
            msUniqueID = sUID
            Try
                oADO.Open()
                Try
                    ' moTemplate is built as a clone of the freshly loaded base, the same pairing
                    ' SetParameters restores after saving.
                    moBaseTemplate = LoadTemplateData(moTradePlanMgr, sStrategy, msUniqueID, oADO)
                    moTemplate = moTradePlanMgr.CloneTemplate(moBaseTemplate)
                Finally
                    oADO.Close()
                    oADO.Dispose()
                End Try

                'Validate that the template is correct for the strategy plot and raffs.
                mbTemplateValid = If(moBaseTemplate IsNot Nothing AndAlso moBaseTemplate.ValidateForStrategies(nValidationError, sValidationMsg), True, False)

                'Copy the base (graphs and model settings) from the INI passed in to the INI of the main strategy file.
                oINI = New CIni(sPath, msUniqueID, "", Nothing)
                Try
                    ' The settings are read with msUniqueID still holding the loaded ID, and the
                    ' INI object is disposed even if ApplySettings throws.
                    ApplySettings(oINI)
                Finally
                    oINI.Dispose()
                End Try
            Finally
                msUniqueID = sSavedUID
            End Try

            'Copy the plotdefs, model input/rules/whatif from the current strategy to the original.
            'This is necessary because these blocks are used for stepping/optimization/inputs.
            If bSaveSettings Then
                sPath = modAppUtils.AppPath & "\Strategies\" & sBaseStrategy & ".ots"
                ' Existing settings in the base file are removed before SaveSettings writes this
                ' block's settings under its restored ID.
                DeleteSettings(sPath)
                SaveSettings(sPath, True)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the block's voted signals into trade-plan orders for one periodicity and compression.
    ''' Every early exit below still writes a zero vote line and an empty order array before
    ''' returning.
    ''' </summary>
    Public Overrides Sub Analyze(
            ByVal oDP As CNSDPBase,
            ByVal nPeriodicity As enuPeriodicity,
            ByVal nCompression As Int16,
            ByVal nStartRec As Integer,
            ByVal nNumRec As Integer,
            ByVal bOptimize As Boolean,
            ByRef tSettings As TypeAnalyzeSettings,
            ByVal oSymbol As INSSymbol,
            ByVal oResult As CVotingResultBase,
            ByRef oSignals As CVotingSignalsBase,
            ByRef anScoreLong() As Int16,
            ByRef anScoreShort() As Int16)

        Dim sSource As String = String.Empty
        Try

            Dim oMyPeriod As New CPeriod(nPeriodicity, nCompression)
            ' DirectCast requires oDP to be a COTDPBase; any other type raises
            ' InvalidCastException here.
            Dim oMyOTDP As COTDPBase = DirectCast(oDP, COTDPBase), y As Integer, x As Integer
            Dim oMyOrders() As COrderStrategy = {}
            Dim oPlanOrders() As COrderStrategy
            Dim aanSignalsBS() As Int16, aanSignalsVL() As Int16, aanSignalsSS() As Integer, anNumBS As Integer() = Nothing, bIsNoData As Boolean
            Dim oSubSignals As CVotingSignalsBase
            Dim nNumSignals As Integer
            Dim nResult As Integer
            Dim anNumSignals As Integer()
            Dim aanSignals As Int16()

            Dim lStartTicks As Long = Now.Ticks

            ' With more than one child signal, the base signals come from child 0, and children
            ' from index 1 on are treated as sub-screens further down. With one or none, the
            ' block's own voted signals are read. The returned count and the arrays passed in are
            ' what the rest of the method works from.
            If oSignals.NumChildSignals > 1 Then
                nNumSignals = oSignals.ChildSignals(0).VotedSignalsRange(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oDP.NumRec, anNumBS, aanSignalsBS, aanSignalsVL)
            Else
                nNumSignals = oSignals.VotedSignalsRange(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oDP.NumRec, anNumBS, aanSignalsBS, aanSignalsVL)
            End If

            'Validate template is not nothing.
            bIsNoData = oDP.NumRec <= 0 OrElse nNumRec <= 0
            bIsNoData = bIsNoData OrElse moBaseTemplate Is Nothing OrElse moTemplate Is Nothing
            bIsNoData = bIsNoData OrElse (mbTemplateValid = False)
            If bIsNoData = False AndAlso nNumSignals <= 0 Then bIsNoData = True
            ' This branch is reached for any of these: no records, a non-positive nNumRec, a
            ' missing template, an invalid template or zero voted signals.
            If bIsNoData Then
                'Set all signals to 0 and exit.
                oSignals.SetVoteLine(oMyPeriod.Periodicity, oMyPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
                oSignals.SetOrders(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oMyOrders)
                Exit Sub
            End If

            'If target = option chain then load the option data.
            If moTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions AndAlso oMyOTDP.OptionData Is Nothing Then
                ' Option data is fetched only when the template targets options and the provider
                ' holds none yet, so a provider keeps the data it already has.
                oMyOTDP.OptionData = modUtilityMain.goOptionsDataManager.LoadOptionable(oMyOTDP.Symbol, oMyOTDP.Country, oMyOTDP.Exchange, enuSymbolType.enuSymbolTypeOption)
            End If

            'If the template target is option chain but the option data could not be loaded, exit.
            If moTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions AndAlso oDP.SupportsOptions = False Then
                oSignals.SetVoteLine(oMyPeriod.Periodicity, oMyPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
                oSignals.SetOrders(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oMyOrders)
                Exit Sub
            End If
            'If the template target is option price and the contract is not an equity option, then exit.
            If moTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions AndAlso oDP.SymbolType <> enuSymbolType.enuSymbolTypeOption AndAlso oDP.SymbolType <> enuSymbolType.enuSymbolTypeFutureOption Then
                oSignals.SetVoteLine(oMyPeriod.Periodicity, oMyPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
                oSignals.SetOrders(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oMyOrders)
                Exit Sub
            End If

            ' For option and future-option symbols, the pair-trader flag must agree with the
            ' target. A pair trader proceeds only with an options target, and a non-pair trader
            ' only with another target. Together with the checks above, an options target needs an
            ' option or future-option symbol on a pair-trader provider that supports options.
            If oDP.SymbolType = enuSymbolType.enuSymbolTypeOption OrElse oDP.SymbolType = enuSymbolType.enuSymbolTypeFutureOption Then
                If oDP.IsPairTrader AndAlso moTemplate.Target <> ITradePlanTemplate.enuTemplateTarget.enuOptions Then
                    oSignals.SetVoteLine(oMyPeriod.Periodicity, oMyPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
                    oSignals.SetOrders(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oMyOrders)
                    Exit Sub
                End If
            End If


            If oDP.SymbolType = enuSymbolType.enuSymbolTypeOption OrElse oDP.SymbolType = enuSymbolType.enuSymbolTypeFutureOption Then
                If oDP.IsPairTrader = False AndAlso moTemplate.Target = ITradePlanTemplate.enuTemplateTarget.enuOptions Then
                    oSignals.SetVoteLine(oMyPeriod.Periodicity, oMyPeriod.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
                    oSignals.SetOrders(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oMyOrders)
                    Exit Sub

                End If
            End If

            'Find the sub-voting screens.

            'Vote sub screens.
            oSubSignals = New CVotingSignals("", False, False, False, 0)
            ' Children from index 1 on are collected as sub-screens. A child that already has a
            ' vote is taken as is, and one with only tracks is first analyzed by moVote and then
            ' added. A child with neither is skipped.
            For x = 1 To oSignals.NumChildSignals - 1
                If oSignals.ChildSignals(x).HasVote = True Then
                    oSubSignals.NumChildSignals += 1
                    oSubSignals.ChildSignals(oSubSignals.NumChildSignals - 1) = oSignals.ChildSignals(x)
                ElseIf oSignals.ChildSignals(x).HasTracks = True Then

                    'Analyze the track signals.
                    moVote.Analyze(oDP, oMyPeriod.Periodicity, oMyPeriod.Compression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSignals.ChildSignals(x), anScoreLong, anScoreShort)
                    oSubSignals.NumChildSignals += 1
                    oSubSignals.ChildSignals(oSubSignals.NumChildSignals - 1) = oSignals.ChildSignals(x)
                End If
            Next

            'Analyze the combined votes of all the children.
            If oSubSignals.NumChildSignals > 0 Then
                ' Several sub-screens are voted together by moVote into oSubSignals before its
                ' range is read, while a single one is read directly. With none, nResult stays 0.
                If oSubSignals.NumChildSignals > 1 Then
                    moVote.Analyze(oDP, oMyPeriod.Periodicity, oMyPeriod.Compression, nStartRec, nNumRec, bOptimize, tSettings, oSymbol, oResult, oSubSignals, anScoreLong, anScoreShort)
                    nResult = oSubSignals.VotedSignalsRange(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oDP.NumRec, anNumSignals, aanSignals, aanSignals)
                Else
                    nResult = oSubSignals.ChildSignals(0).VotedSignalsRange(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, oDP.NumRec, anNumSignals, aanSignals, aanSignals)
                End If
            End If

            ' A zero result passes Nothing to ApplyPlan in place of the sub-screen counts.
            If nResult = 0 Then anNumSignals = Nothing
            ' nNumSignals is at least 1 here because the check above exits on zero. anNumBS is
            ' copied into an Integer array of that length, so it must not hold more than
            ' nNumSignals entries.
            ReDim aanSignalsSS(nNumSignals - 1)
            anNumBS.CopyTo(aanSignalsSS, 0)

            ' ApplyPlan works over the inclusive bar range nStartRec to nStartRec + nNumRec - 1;
            ' for example, 100 and 50 give bars 100 through 149. Its return value is the count
            ' passed to SetOrders together with oPlanOrders.
            y = ApplyPlan(oDP, oMyOTDP, oMyOTDP.ArrTBO, oMyOTDP.ArrClose(), oMyOTDP.TradePeriodPC.NumBarsPerYear, tSettings.tCommissions, aanSignalsBS, aanSignalsVL, aanSignalsSS, anNumSignals, nNumSignals, oPlanOrders, nStartRec, nStartRec + nNumRec - 1, MechanicalExits, mbOneOrderOnly, moTemplate, msUniqueID, msStrategyDisplayName, mnEntryType)

            oSignals.SetVoteLineRange(oMyPeriod.Periodicity, oMyPeriod.Compression, 0, nNumSignals, aanSignalsSS, aanSignalsBS, aanSignalsVL)
            oSignals.SetOrders(oMyPeriod.Periodicity, oMyPeriod.Compression, y, oPlanOrders)
            ' TickCount for this periodicity and compression advances once per completed analysis;
            ' the early exits above leave it unchanged.
            oSignals.TickCount(oMyPeriod.Periodicity, oMyPeriod.Compression) += 1

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, False)
        End Try
    End Sub

End Class
