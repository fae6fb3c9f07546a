' Sets up and tunes the execution and stop settings of a stop strategy block. The Init routines
' fill the entry, exit and re-entry records, either from INI settings and a parameter table or
' with fixed defaults. PrepareStops and PrepareEntryExecution run over the backtest window: each
' reuses results saved for the same period, compression and backtest end date, or searches for
' better parameters through COptimizator.OptimizeMultiParams and then saves them. The search calls
' back into StopOptimizator or EntryOptimizator to apply each candidate. The Execution Data
' routines later read the chosen entry values from mtEntryExecution.afOptParam.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex

Partial Public Class CBlockStops
    Inherits CStrategyBlockBase

#Region "Class-Level Declarations"

#End Region

#Region "INI Initialization"

    ''' <summary>
    ''' Builds the re-entry record from the INI file and the rows of mdtReEntryParameters, one
    ''' parameter per row, with every optimized value starting at its default.
    ''' </summary>
    Private Sub InitReEntryExecution(ByVal oIni As CIni)

        Dim i As Int32
        Dim nOptimizeBy As enuCalculationType

        ' The general OptimizeBy setting only serves as the fallback for OptimizeReEntryBy below,
        ' so a re-entry metric set in the Execution section overrides it.
        nOptimizeBy = CType(oIni.LoadData("General", "OptimizeBy", CInt(enuCalculationType.enuCalculationTypeNetProfit)), enuCalculationType)
        mtReEntryExecution.mnExecution = CType(oIni.LoadData("Execution", "ReEntryExecution", CInt(enumReEntryExecution.enuNone)), enumReEntryExecution)
        mtReEntryExecution.mnOptimizeBy = CType(oIni.LoadData("Execution", "OptimizeReEntryBy", CInt(nOptimizeBy)), enuCalculationType)
        ' The name is built from the enum's member name, so a loaded value outside the enum yields
        ' its number instead.
        mtReEntryExecution.msName = "ReEntry_" & mtReEntryExecution.mnExecution.ToString
        mtReEntryExecution.mnNumParam = mdtReEntryParameters.Rows.Count
        mtReEntryExecution.bEnabled = True
        mtReEntryExecution.bOptimize = False
        ' With no parameter rows the bounds are 0 To -1, which gives zero-length arrays rather
        ' than an error.
        ReDim mtReEntryExecution.abOptimize(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afDefParam(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afOptParam(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afMinParam(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afMaxParam(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afIncParam(0 To (mtReEntryExecution.mnNumParam - 1))

        With mtReEntryExecution
            For i = 0 To (.mnNumParam - 1)

                .abOptimize(i) = CBool(mdtReEntryParameters.Rows(i).Item("Optimize"))
                ' The record counts as optimizable if any single row asks for optimization.
                .bOptimize = .bOptimize OrElse .abOptimize(i)
                .afDefParam(i) = CSng(mdtReEntryParameters.Rows(i).Item("DefaultValue"))
                .afMinParam(i) = CSng(mdtReEntryParameters.Rows(i).Item("MinValue"))
                .afMaxParam(i) = CSng(mdtReEntryParameters.Rows(i).Item("MaxValue"))
                .afIncParam(i) = CSng(mdtReEntryParameters.Rows(i).Item("Increment"))
                .afOptParam(i) = .afDefParam(i)
            Next i
        End With
    End Sub

    ''' <summary>
    ''' The default entry execution has no parameters, so every array is empty and bOptimize is
    ''' False; PrepareEntryExecution then only copies the empty defaults.
    ''' </summary>
    Private Sub InitDefaultEntryExecution()
        mtEntryExecution.mnExecution = enumEntryExecution.enuMarketOnClose
        mtEntryExecution.mnOptimizeBy = enuCalculationType.enuCalculationTypeNetProfit
        mtEntryExecution.mnEnterTrades = enumEnterTrades.enuBoth
        mtEntryExecution.msName = "Entry_" & mtEntryExecution.mnExecution.ToString & "_" & mtEntryExecution.mnEnterTrades.ToString
        mtEntryExecution.bOptimize = False
        mtEntryExecution.bEnabled = True
        mtEntryExecution.mnNumParam = 0
        ReDim mtEntryExecution.abOptimize(0 To (mtEntryExecution.mnNumParam - 1))
        ReDim mtEntryExecution.afDefParam(0 To (mtEntryExecution.mnNumParam - 1))
        ReDim mtEntryExecution.afOptParam(0 To (mtEntryExecution.mnNumParam - 1))
        ReDim mtEntryExecution.afMinParam(0 To (mtEntryExecution.mnNumParam - 1))
        ReDim mtEntryExecution.afMaxParam(0 To (mtEntryExecution.mnNumParam - 1))
        ReDim mtEntryExecution.afIncParam(0 To (mtEntryExecution.mnNumParam - 1))
    End Sub

    ''' <summary>
    ''' Only the execution mode, metric and name are set here; the exit metric chosen here is the
    ''' one OptimizeStop uses to score every stop.
    ''' </summary>
    Private Sub InitDefaultExitExecution()
        mtExitExecution.mnExecution = enumExitExecution.enuMarketOnClose
        mtExitExecution.mnOptimizeBy = enuCalculationType.enuCalculationTypeNetProfit
        mtExitExecution.msName = "Exit_" & mtExitExecution.mnExecution.ToString
    End Sub

    ''' <summary>
    ''' Resets re-entry to none with empty parameter arrays, the same zero-length shape that
    ''' InitReEntryExecution produces when the table has no rows.
    ''' </summary>
    Private Sub InitDefaultReEntryExecution()
        mtReEntryExecution.mnExecution = enumReEntryExecution.enuNone
        mtReEntryExecution.mnOptimizeBy = enuCalculationType.enuCalculationTypeNetProfit
        mtReEntryExecution.msName = "ReEntry_" & mtReEntryExecution.mnExecution.ToString
        mtReEntryExecution.mnNumParam = 0
        ReDim mtReEntryExecution.abOptimize(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afDefParam(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afOptParam(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afMinParam(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afMaxParam(0 To (mtReEntryExecution.mnNumParam - 1))
        ReDim mtReEntryExecution.afIncParam(0 To (mtReEntryExecution.mnNumParam - 1))
    End Sub

#End Region

#Region "Optimize"

    ''' <summary>
    ''' Gives each enabled stop its parameters: defaults when it is not optimized, saved values when
    ''' valid and no new search is forced, or a fresh search on the backtest window. It returns
    ''' whether any search reported success, and sets bDisable when the user may not optimize.
    ''' </summary>
    Private Function PrepareStops(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal tSettings As TypeAnalyzeSettings, ByVal bOptimize As Boolean, ByVal nPass As enuNeuralNetworkPass, ByVal anSig() As Int32, ByVal anLongScore() As Int16, ByVal anShortScore() As Int16, ByVal nNumSig As Int32, ByVal nBegBT As Int32, ByVal nLenBT As Int32, ByVal nBegFT As Int32, ByVal nLenFT As Int32, ByRef bDisable As Boolean) As Boolean

        Dim tStopInfo As TypeStopInfo
        Dim bOptimizeStops As Boolean
        Dim bStopsOptimized As Boolean
        Dim nStopProg As Int32
        Dim nNextProgress As Int32
        Dim colStopResults As SortedList
        Dim bSaveOptResults As Boolean
        Dim afParam() As Single
        Dim afSavedParam() As Single
        Dim nProgress As Int32
        Dim colSavedResults As SortedList
        Dim oStop As CStopBase
        Dim sTimeFrame As String
        Dim bAuthorized As Boolean

        sTimeFrame = ""
        bAuthorized = goSecurity.AuthorizedRunAdvancedStrategies

        ' The saved "Stops" results are loaded only if some enabled stop is optimizable and has
        ' parameters. The second loop reads colSavedResults only for stops that meet the same
        ' test.
        For Each tStopInfo In mcolStops.Values
            If tStopInfo.bEnabled AndAlso tStopInfo.bOptimize AndAlso tStopInfo.oStop.NumParameters > 0 Then
                bOptimizeStops = True
                Exit For
            End If
        Next tStopInfo

        If bOptimizeStops Then
            sTimeFrame = oDP.Period.DescriptionTL
            CStrategyBlockUtils.LoadResults(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Stops", tSettings, colSavedResults)
        End If

        colStopResults = New SortedList(mcolStops.Count)
        For nStopProg = 0 To (mcolStops.Count - 1)
            tStopInfo = CType(mcolStops.GetByIndex(nStopProg), TypeStopInfo)

            If tStopInfo.bEnabled Then
                oStop = tStopInfo.oStop

                afParam = tStopInfo.afDefParam
                If tStopInfo.bOptimize AndAlso oStop.NumParameters > 0 Then
                    ' Return Nothing in a Boolean function returns False, so the caller sees no
                    ' optimization along with bDisable set.
                    If (Not bAuthorized) Then
                        'Disabled due to unauthorized access
                        bDisable = True
                        Return Nothing
                    End If

                    If colSavedResults.Contains(oStop.Name) Then
                        afSavedParam = DirectCast(colSavedResults.Item(oStop.Name), Single())
                        ' A saved set whose length differs from the stop's current parameter count
                        ' is discarded, which forces a new search instead of applying mismatched
                        ' values.
                        If afSavedParam.Length = oStop.NumParameters Then
                            afParam = afSavedParam
                        Else
                            afParam = Nothing
                        End If
                    Else
                        afParam = Nothing
                    End If

                    If bOptimize Or (afParam Is Nothing) Then
                        ' With an empty backtest window nothing can be searched, so the defaults
                        ' are used and nothing is recorded for this stop.
                        If nLenBT > 0 Then
                            ' Or does not short-circuit, so OptimizeStop runs for every such stop
                            ' even after an earlier one has succeeded.
                            bSaveOptResults = bSaveOptResults Or OptimizeStop(tStopInfo, oDP, oSymbol, anSig, anLongScore, anShortScore, nBegBT, nLenBT)
                            ' Stop names are the keys, so two stops with the same name would make
                            ' SortedList.Add throw.
                            colStopResults.Add(oStop.Name, tStopInfo.afOptParam)
                            bStopsOptimized = True
                            afParam = tStopInfo.afOptParam
                        Else
                            afParam = tStopInfo.afDefParam
                        End If
                    Else
                        ' Reused saved values are recorded too, so the saved set written below
                        ' still covers every optimizable stop and not only the ones searched this
                        ' time.
                        colStopResults.Add(oStop.Name, afParam)
                    End If
                Else
                    afParam = tStopInfo.afDefParam
                End If

                ' The chosen set is applied to the stop after any search, whatever values the
                ' search applied while trying candidates.
                SetStopParams(oStop, afParam)
            End If

            If bSaveOptResults Then
                ' For example, with 3 stops the steps give CInt(33.3)=33 and CInt(66.7)=67. The
                ' first is shown because 33 exceeds the initial nNextProgress of 0, and the second
                ' because 67 exceeds 38.
                nProgress = CInt(((nStopProg + 1) / mcolStops.Count) * 100)
                If nProgress Mod 5 = 0 Or nProgress > nNextProgress Then
                    If nPass <> enuNeuralNetworkPass.enuAnalyze Then
                        goProcess.ProcessMajor = String.Format("{0}: Collecting Samples...", oDP.Symbol)
                    Else
                        goProcess.ProcessMajor = String.Format("{0}: {1}: Optimizing {2} {3} ({4})%...", oDP.Symbol, msStrategyDisplayName, msUniqueID, sTimeFrame, nProgress)
                    End If
                    nNextProgress = nProgress + 5
                End If
            End If

            goProcess.DoEvents(False)
        Next nStopProg

        ' Results are written back only when at least one search ran, so a run that reuses saved
        ' values leaves the stored set untouched.
        If bStopsOptimized = True Then
            CStrategyBlockUtils.SaveResults(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Stops", tSettings, colStopResults)
        End If

        Return bSaveOptResults

    End Function

    ''' <summary>
    ''' Searches one stop's parameters on the backtest window. It builds a separate CBlockStops that
    ''' holds only this stop and no entries, and evaluates it on a copy of the data taken with
    ''' nStartRec + nNumRec as the end. The result is left in tStopInfo.afOptParam.
    ''' </summary>
    Private Function OptimizeStop(ByRef tStopInfo As TypeStopInfo, ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal anSig() As Int32, ByVal anLongScore() As Int16, ByVal anShortScore() As Int16, ByVal nStartRec As Int32, ByVal nNumRec As Int32) As Boolean
        Dim bSuccess As Boolean
        Try
            Dim nP As Int32
            Dim dDP As COTDPBase
            Dim i As Integer
            Dim colArgs As SortedList
            Dim oBlock As CBlockStops

            colArgs = New SortedList
            oBlock = New CBlockStops

            bSuccess = False

            nP = nStartRec + nNumRec
            dDP = DirectCast(DirectCast(oDP, CDP).Copy(nP), COTDPBase)

            'Build a stop block with a single stop
            oBlock.CacheExits = False
            oBlock.UseEntries = False
            ' The callback finds the stop under the key "Stop". Because the same stop object is
            ' also inside oBlock, values the callback sets are the ones oBlock is scored with.
            colArgs.Add("Stop", tStopInfo.oStop)
            oBlock.AddStop(tStopInfo.oStop)

            'Start from default parameters
            tStopInfo.afDefParam.CopyTo(tStopInfo.afOptParam, 0)

            If gtsOptimize.TraceInfo Then
                For i = 0 To (tStopInfo.oStop.NumParameters - 1)
                Next i
            End If
            'Optimize stop
            bSuccess = COptimizator.OptimizeMultiParams(oBlock, True, dDP, oSymbol, anSig, anLongScore, anShortScore, nP, True, nStartRec, nNumRec, mtExitExecution.mnOptimizeBy, tStopInfo.abOptimize, tStopInfo.afMinParam, tStopInfo.afMaxParam, tStopInfo.afIncParam, tStopInfo.afDefParam, tStopInfo.afOptParam, tStopInfo.oStop.NumParameters, AddressOf StopOptimizator, colArgs)

            If gtsOptimize.TraceInfo Then
                For i = 0 To (tStopInfo.oStop.NumParameters - 1)
                Next i
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Search callback that applies one candidate set to the stop passed in oListArgs. It ignores
    ''' the signal and range arguments and always reports success.
    ''' </summary>
    Private Function StopOptimizator(ByRef anSig() As Int32, ByRef nNumSig As Int32, ByVal oDP As CNSDPBase, ByVal nStartRec As Int32, ByVal nNumRec As Int32, ByVal oListArgs As SortedList, ByVal afParams() As Single) As Boolean
        Dim oStop As CStopBase
        Dim i As Int32

        oStop = DirectCast(oListArgs.Item("Stop"), CStopBase)

        For i = 0 To (oStop.NumParameters - 1)
            ' Boolean and string parameters keep their current values, so only numeric parameters
            ' take part in the search.
            If (oStop.ParameterType(i) <> enuParamType.enuParamTypeBoolean) And (oStop.ParameterType(i) <> enuParamType.enuParamTypeString) Then
                'Categories and files should not be optimized
                oStop.ParameterValue(i) = afParams(i)
            End If
        Next i

        Return True
    End Function

    ''' <summary>
    ''' Applies a parameter set to a stop with the same numeric-only filter as StopOptimizator.
    ''' afParam needs at least NumParameters entries.
    ''' </summary>
    Private Sub SetStopParams(ByVal oStop As CStopBase, ByVal afParam() As Single)
        Dim i As Int32
        For i = 0 To (oStop.NumParameters - 1)
            If (oStop.ParameterType(i) <> enuParamType.enuParamTypeBoolean) And (oStop.ParameterType(i) <> enuParamType.enuParamTypeString) Then
                'Categories and files should not be optimized
                oStop.ParameterValue(i) = afParam(i)
            End If
        Next i
    End Sub

#End Region

#Region "Execution Optimize"

    ''' <summary>
    ''' Fills mtEntryExecution.afOptParam: with saved or newly searched values when entry
    ''' optimization is on, otherwise with the defaults. It returns the incoming bOptimize flag,
    ''' ORed with the search result when a search runs.
    ''' </summary>
    Private Function PrepareEntryExecution(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal tSettings As TypeAnalyzeSettings, ByVal oProfitData As IProfitData, ByVal bOptimize As Boolean, ByVal nPass As enuNeuralNetworkPass, ByVal anSig() As Int32, ByVal anLongScore() As Int16, ByVal anShortScore() As Int16, ByVal nNumSig As Int32, ByVal nBegBT As Int32, ByVal nLenBT As Int32, ByVal nBegFT As Int32, ByVal nLenFT As Int32) As Boolean

        Dim sTimeFrame As String

        If mtEntryExecution.bOptimize Then
            sTimeFrame = oDP.Period.DescriptionTL
            ' A forced search or a failed load of the saved entry result under msName both lead to
            ' a new search. A successful load has already filled afOptParam.
            If (bOptimize Or (CStrategyBlockUtils.LoadResult(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Entry", mtEntryExecution.msName, tSettings, mtEntryExecution.afOptParam) = False)) Then
                If nLenBT > 0 Then
                    If nPass <> enuNeuralNetworkPass.enuAnalyze Then
                        goProcess.ProcessMajor = String.Format("{0}: Collecting Samples...", oDP.Symbol)
                    Else
                        goProcess.ProcessMajor = String.Format("{0}: {1}: Optimizing entry execution {2} {3}...", oDP.Symbol, msStrategyDisplayName, msUniqueID, sTimeFrame)
                    End If
                    ' Or does not short-circuit, so OptimizeEntry runs even when bOptimize is
                    ' already True.
                    bOptimize = bOptimize Or OptimizeEntry(oDP, oSymbol, oProfitData, anSig, anLongScore, anShortScore, nBegBT, nLenBT)
                    ' The result is saved even when the search reports failure.
                    CStrategyBlockUtils.SaveResult(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Entry", mtEntryExecution.msName, tSettings, mtEntryExecution.afOptParam)
                Else
                    mtEntryExecution.afDefParam.CopyTo(mtEntryExecution.afOptParam, 0)
                End If
            End If
        Else
            mtEntryExecution.afDefParam.CopyTo(mtEntryExecution.afOptParam, 0)
        End If
        Return bOptimize
    End Function

    ''' <summary>
    ''' Searches the entry parameters by scoring this block itself over the backtest window on a
    ''' copied data provider. The chosen values land in mtEntryExecution.afOptParam.
    ''' </summary>
    Private Function OptimizeEntry(ByVal oDP As CNSDPBase, ByVal oSymbol As INSSymbol, ByVal oProfitData As IProfitData, ByVal anSig() As Int32, ByVal anLongScore() As Int16, ByVal anShortScore() As Int16, ByVal nStartRec As Int32, ByVal nNumRec As Int32) As Boolean
        Dim bSuccess As Boolean
        Try
            Dim nEndRec As Int32
            Dim dDP As COTDPBase
            Dim i As Integer
            Dim colArgs As SortedList
            Dim afParams() As Single

            colArgs = New SortedList

            bSuccess = False

            nEndRec = nStartRec + nNumRec
            dDP = DirectCast(DirectCast(oDP, CDP).Copy(nEndRec), COTDPBase)

            ReDim afParams(0 To (mtEntryExecution.mnNumParam - 1))

            If gtsOptimize.TraceInfo Then
                For i = 0 To (mtEntryExecution.mnNumParam - 1)
                Next i
            End If
            ' EntryOptimizator writes each candidate into afOptParam, which is where this block
            ' reads its entry settings, so every candidate is scored with its own values.
            bSuccess = COptimizator.OptimizeMultiParams(Me, True, dDP, oSymbol, anSig, anLongScore, anShortScore, nEndRec, True, nStartRec, nNumRec, mtEntryExecution.mnOptimizeBy, mtEntryExecution.abOptimize, mtEntryExecution.afMinParam, mtEntryExecution.afMaxParam, mtEntryExecution.afIncParam, mtEntryExecution.afDefParam, afParams, mtEntryExecution.mnNumParam, AddressOf EntryOptimizator, colArgs)
            ' Copying the optimizer's output afterwards leaves afOptParam holding the chosen set
            ' rather than the last candidate the search tried.
            afParams.CopyTo(mtEntryExecution.afOptParam, 0)
            If gtsOptimize.TraceInfo Then
                For i = 0 To (mtEntryExecution.mnNumParam - 1)
                Next i
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Search callback for entry execution that copies the candidate into afOptParam for the next
    ''' evaluation of this block. It always returns True.
    ''' </summary>
    Private Function EntryOptimizator(ByRef anSig() As Int32, ByRef nNumSig As Int32, ByVal oDP As CNSDPBase, ByVal nStartRec As Int32, ByVal nNumRec As Int32, ByVal oListArgs As SortedList, ByVal afParams() As Single) As Boolean
        Dim i As Int32

        For i = 0 To (mtEntryExecution.mnNumParam - 1)
            mtEntryExecution.afOptParam(i) = afParams(i)
        Next i

        Return True
    End Function

#End Region

#Region "Execution Data"

    ''' <summary>
    ''' Computes highest-high and lowest-low series with a shared look-back, and returns the entry
    ''' time limit. It returns False if either indicator fails or yields no array.
    ''' </summary>
    Private Function GetEntryExecutionData(ByVal oDP As CNSDPBase, ByRef afHighHigh() As Single, ByRef afLowLow() As Single, ByRef nTimeLimit As Int32) As Boolean
        Dim nIBLen As Int32 'Indicator look back length
        Dim oHHP As CIndicatorBase
        Dim oLLP As CIndicatorBase
        Dim afNull() As Single
        Dim bRet1 As Boolean
        Dim bRet2 As Boolean

        ' Indices 2 and 3 of the optimized entry parameters are read as the look-back length and
        ' time limit, so this needs at least four entry parameters. CInt rounds halves to even,
        ' for example 2.5 becomes 2.
        nIBLen = CInt(mtEntryExecution.afOptParam(2))
        ' nTimeLimit is set before any indicator runs, so it holds a value even when the function
        ' returns False.
        nTimeLimit = CInt(mtEntryExecution.afOptParam(3))

        ' Highest High Price
        oHHP = CVotingEngineLib.CreateIndicatorObject(CStr(gcolAllIndicators.Item("Highest High Price")))

        ' The indicator classes are looked up by display name in gcolAllIndicators, and parameter
        ' 0 receives the look-back length.
        oHHP.ParameterValue(0) = CSng(nIBLen)
        ' The second output series is not used and goes to afNull.
        If Not oHHP.GetEntryFilterData(oDP, goIndiLib, afHighHigh, afNull, bRet1) Then
            Return False
        End If

        If afHighHigh Is Nothing Then Return False

        ' Lowest Low Price
        oLLP = CVotingEngineLib.CreateIndicatorObject(CStr(gcolAllIndicators.Item("Lowest Low Price")))

        oLLP.ParameterValue(0) = CSng(nIBLen)
        If Not oLLP.GetEntryFilterData(oDP, goIndiLib, afLowLow, afNull, bRet2) Then
            Return False
        End If
        If afLowLow Is Nothing Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns the bar dates, the data provider's trading-period object and the minute margins
    ''' after the open and before the close. oDP must be a COTDPBase or the cast throws.
    ''' </summary>
    Private Sub GetEntryExecutionTimeBoundaryData(ByVal oDP As CNSDPBase, ByRef adDate() As Date, ByRef oTP As INSTradePeriodPC, ByRef nMinsAfterOpen As Int32, ByRef nMinsBeforeClose As Int32)

        adDate = oDP.ArrDate
        oTP = DirectCast(oDP, COTDPBase).TradePeriodPC
        ' With no entry parameters, as after InitDefaultEntryExecution, both margins are zero.
        ' Otherwise indices 0 and 1 hold the minutes after the open and before the close.
        If mtEntryExecution.afOptParam.Length = 0 Then
            nMinsAfterOpen = 0
            nMinsBeforeClose = 0
        Else
            nMinsAfterOpen = CInt(mtEntryExecution.afOptParam(0))
            nMinsBeforeClose = CInt(mtEntryExecution.afOptParam(1))
        End If
    End Sub

#End Region

End Class
