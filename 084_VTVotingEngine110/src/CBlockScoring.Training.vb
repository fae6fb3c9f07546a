' Trains and applies neural networks that score strategy records, either one network set per
' symbol or one global set, all stored in the strategy's Jet database at msStrategyPath under
' msUniqueID. Training first checks the collect/retrain flags and authorization, then runs the
' frmNNRun form on the shared matNN, moLongNN and moShortNN fields and writes sample settings to
' the strategy's ini section; PerformFinalTasks then reloads the networks, drops empty tables and
' compacts the database. Training rows come from CalculateTarget, are packed by FormatData and are
' appended by SaveDataToTable. At scoring time, AssignScore picks a network with LoadLocalNetwork,
' feeds it inputs from PerformRescale, merges cluster individuals and can log each result through
' LogScore.
Imports ZenveLor
Imports VelnoMex
Imports VTNeuralNetworkSolver110

Partial Public Class CBlockScoring
    Inherits CStrategyBlockBase

    ''' <summary>
    ''' Formula root name handed to VBATarget when the target type is the formula target.
    ''' </summary>
    Private msVBARootName As String

    'Parameters

    'Neural Networks

    Private Sub TrainPerSymbol(ByVal oSymbol As INSSymbol)
        ' While collecting, training goes ahead only if a retrain was requested; when not
        ' collecting, it always goes ahead.
        If (mbCollect = True) Then
            If mbRetrain = False Then Exit Sub
        End If
        ' Authorization is checked for this symbol's type only, so one unauthorized type skips
        ' only that symbol.
        If goSecurity.AuthorizedARM2(oSymbol.SymbolType) = False Then Exit Sub

        If moLongNN.Global = False Then
            Dim bTrained As Boolean
            Dim oData As CADOConnection
            Dim oIni As CIni
            Dim oNNRun As frmNNRun
            Dim sSymbol As String

            sSymbol = oSymbol.Symbol
            ' Futures networks are keyed by their commodity string rather than the contract
            ' symbol, so all contracts of one commodity share a network.
            If oSymbol.SymbolType = enuSymbolType.enuSymbolTypeFuture Then sSymbol = oSymbol.GetString("Commodity")

            ' The connection is used only for the trained-state query and is closed and disposed
            ' before the training form opens the database.
            oData = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
            oData.Open()
            bTrained = moLongNN.IsTrainedSymbol(oData, msUniqueID, sSymbol)
            oData.Close()
            oData.Dispose()

            ' Training runs only once per symbol; an already trained symbol is left untouched.
            If bTrained = False Then
                oIni = New CIni(msStrategyPath, msUniqueID)
                ' Networks are rebuilt from the ini before the form runs, so matNN and the
                ' long/short networks reflect the current settings.
                InitNetworks(msStrategyPath, oIni)
                oNNRun = New frmNNRun
                oNNRun.Show()
                ' The last argument is the negation of mbLogScore, so the form gets False whenever
                ' score logging is on.
                oNNRun.Run(msUniqueID, _
                           sSymbol, _
                           matNN, _
                           moLongNN, moShortNN, _
                           modAIUtils.GetInputTypes(mcolInputs, True), _
                           modAIUtils.GetInputTypes(mcolInputs, False), _
                           Not mbLogScore)
                oNNRun.Dispose()

                oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
                oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)
                ' Sample counts are stored as zero on this path; PerformFinalTasks writes the real
                ' counts mnLongSamples and mnShortSamples.
                oIni.SaveData("Samples", "NumLong", 0)
                oIni.SaveData("Samples", "NumShort", 0)

                oIni.Dispose()
                oIni = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Global training path; it runs the form once for all symbols (empty symbol string) and always
    ''' finishes with PerformFinalTasks, even when the networks are not global.
    ''' </summary>
    Private Sub Train()

        If (mbCollect = True) Then
            If mbRetrain = False Then Exit Sub
        End If
        ' Exits only when none of the funds, stocks or futures authorizations is granted; any one
        ' of them is enough to continue.
        If goSecurity.AuthorizedARM2Funds = False And goSecurity.AuthorizedARM2Stocks = False And goSecurity.AuthorizedARM2Futures = False Then Exit Sub

        If moLongNN.Global = True Then
            Dim oIni As CIni
            Dim oNNRun As frmNNRun

            oIni = New CIni(msStrategyPath, msUniqueID)
            InitNetworks(msStrategyPath, oIni)
            oNNRun = New frmNNRun
            oNNRun.Show()
            ' Unlike the per-symbol path, the last argument here comes from the internal
            ' authorization flag rather than from mbLogScore.
            oNNRun.Run(msUniqueID, vbNullString, matNN, moLongNN, moShortNN, GetInputTypes(mcolInputs, True), GetInputTypes(mcolInputs, False), Not goSecurity.AuthorizedDalrizaInternal)
            oNNRun.Dispose()

            oIni.Dispose()
            oIni = Nothing
        End If

        PerformFinalTasks()
    End Sub

    ''' <summary>
    ''' Finishing step after training; it reloads networks only when the database reports that some
    ''' network or net still has to be created.
    ''' </summary>
    Private Sub PerformFinalTasks()
        Dim bCreateNN As Boolean
        Dim bCreateNet As Boolean
        Dim bCreateNN2 As Boolean
        Dim bCreateNet2 As Boolean
        Dim bOther1 As Boolean
        Dim bOther2 As Boolean
        Dim oIni As CIni
        Dim oData As CADOConnection

        oData = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        oData.Open()
        ' The four creation flags come back from CheckNetworkExistance; the two other outputs are
        ' not read here.
        Call moLongNN.CheckNetworkExistance(oData, msUniqueID, bCreateNN, bCreateNet, bCreateNN2, bCreateNet2, bOther1, bOther2)
        oData.Close()
        oData.Dispose()

        oIni = New CIni(msStrategyPath, msUniqueID)
        ' If any of the four creation flags is set, the networks are re-initialised, the retrain
        ' flag and the real sample counts are saved, and the networks are reloaded from the
        ' database.
        If (bCreateNN Or bCreateNet Or bCreateNN2 Or bCreateNet2) Then
            InitNetworks(msStrategyPath, oIni)
            mbRetrain = False 'Prevent loop!
            oIni.SaveData("Train", "Value", mbRetrain)
            oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
            oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)
            oIni.SaveData("Samples", "NumLong", mnLongSamples)
            oIni.SaveData("Samples", "NumShort", mnShortSamples)
            InitializeNetworksFromDB(oIni)
        End If

        oIni.Dispose()
        oIni = Nothing

        ' Empty tables are removed before compaction, so the compacted file does not keep them.
        RemoveEmptyTables()
        Call DBCompact(msStrategyPath)
    End Sub

    ''' <summary>
    ''' Fills afTarget and anBarsInTrade for records nStartRec through nStartRec+nNumRec-1, one
    ''' trade simulation per record.
    ''' </summary>
    Private Sub CalculateTarget(ByVal bLong As Boolean, _
                                  ByVal oDP As COTDPBase, _
                                  ByVal oSymbol As INSSymbol, _
                                  ByVal nStartRec As Integer, _
                                  ByVal nNumRec As Integer, _
                                  ByRef afTarget() As Single, _
                                  ByRef anBarsInTrade() As Integer, _
                                  ByVal tSettings As TypeAnalyzeSettings, _
                                  ByVal oResult As CVotingResultBase, _
                                  ByVal anLongScore() As Short, _
                                  ByVal anShortScore() As Short)
        Dim anBitMapStream((oDP.NumRec - 1)) As Integer
        Dim nRec As Integer

        ' Both arrays are sized so they can be indexed by absolute record number; slots below
        ' nStartRec stay zero.
        ReDim anBarsInTrade(nStartRec + nNumRec - 1)
        ReDim afTarget(nStartRec + nNumRec - 1)

        For nRec = nStartRec To nStartRec + nNumRec - 1
            CalculateTargetPerRecord(bLong, oDP, _
                                     oSymbol, _
                                     nRec, _
                                     anBarsInTrade, _
                                     afTarget, _
                                     tSettings, _
                                     oResult, _
                                     anLongScore, _
                                     anShortScore)
        Next nRec
    End Sub

    ''' <summary>
    ''' Computes one record's target value in the units of mnTargetType, using the simulated trade
    ''' that GetTargetOrders returns for that record.
    ''' </summary>
    Private Sub CalculateTargetPerRecord(ByVal bLong As Boolean, _
                                         ByVal oDP As COTDPBase, _
                                         ByVal oSymbol As INSSymbol, _
                                         ByVal nRec As Integer, _
                                         ByRef anBarsInTrade() As Integer, _
                                         ByRef afTarget() As Single, _
                                         ByVal tSettings As TypeAnalyzeSettings, _
                                         ByVal oResult As CVotingResultBase, _
                                         ByVal anLongScore() As Short, _
                                         ByVal anShortScore() As Short)
        Dim nBarsInTrade As Integer
        Dim oTrade As COrderStrategy
        Dim sFilename As String = IO.Path.GetFileNameWithoutExtension(msStrategyPath)

        ' When no trade can be built, the target is set to NaN and anBarsInTrade keeps its earlier
        ' value; FormatData later drops NaN targets as bad records.
        If Not GetTargetOrders(bLong, nRec, oDP, oSymbol, mbTradePlan, moTradePlans, moStops, tSettings, oResult, anLongScore, anShortScore, msUniqueID, sFilename, nBarsInTrade, oTrade) Then
            afTarget(nRec) = Single.NaN
            Exit Sub
        End If

        anBarsInTrade(nRec) = nBarsInTrade

        Select Case mnTargetType
            Case CNeuralNetwork.enuTargetType.enuProfit
                afTarget(nRec) = oTrade.fProfitPctGross

            Case CNeuralNetwork.enuTargetType.enuAPR
                afTarget(nRec) = oTrade.fAPR

            Case CNeuralNetwork.enuTargetType.enuDirection
                ' Direction target is binary: gross profit above zero gives 1, zero or a loss
                ' gives 0.
                afTarget(nRec) = IIf(oTrade.fProfitPctGross > 0, 1, 0)

            Case CNeuralNetwork.enuTargetType.enuSignalToNoise
                afTarget(nRec) = SignalToNoiseRatio(bLong, nRec, nBarsInTrade, oDP)

            Case CNeuralNetwork.enuTargetType.enuExcursion
                afTarget(nRec) = Excursion(bLong, nRec, nBarsInTrade, oTrade.fProfitPctGross, oDP)

            Case CNeuralNetwork.enuTargetType.enuWildersRisk
                afTarget(nRec) = WildersRisk(bLong, nRec, nBarsInTrade, oDP)

            Case CNeuralNetwork.enuTargetType.enuRange
                ' Range, NetRange and HurstExponent take mfTargetParameter as an extra setting;
                ' the other statistical targets use only the trade span.
                afTarget(nRec) = Range(nRec, nBarsInTrade, oDP, mfTargetParameter)

            Case CNeuralNetwork.enuTargetType.enuNetRange
                afTarget(nRec) = NetRange(nRec, nBarsInTrade, oDP, mfTargetParameter)

            Case CNeuralNetwork.enuTargetType.enuRangeSignChanges
                afTarget(nRec) = RangeSignChanges(nRec, nBarsInTrade, oDP)

            Case CNeuralNetwork.enuTargetType.enuDirectionChanges
                afTarget(nRec) = DirectionChanges(nRec, nBarsInTrade, oDP)

            Case CNeuralNetwork.enuTargetType.enuHurstExponent
                afTarget(nRec) = HurstExponent(nRec, nBarsInTrade, oDP, mfTargetParameter)

            Case CNeuralNetwork.enuTargetType.enuOmniLanguageFormula
                afTarget(nRec) = VBATarget(bLong, nRec, nBarsInTrade, oDP, msVBARootName)

            Case CNeuralNetwork.enuTargetType.enuTickProfit
                ' Profit counted in ticks, with the sign flipped for shorts. Example: long entry
                ' 100, exit 101.5, tick size 0.25 gives 6; the same prices on a short give -6. A
                ' zero tick size falls back to mfTargetParameter as the divisor.
                afTarget(nRec) = ((oTrade.fExitValue - oTrade.fEntryValue) / IIf(oDP.TickSize <> 0, oDP.TickSize, mfTargetParameter)) * IIf(bLong, 1, -1)
            Case CNeuralNetwork.enuTargetType.enuPositiveTickProfit
                ' Same tick count, but losses are floored at 0, so the target is never negative.
                afTarget(nRec) = Math.Max(0, ((oTrade.fExitValue - oTrade.fEntryValue) / IIf(oDP.TickSize <> 0, oDP.TickSize, mfTargetParameter)) * IIf(bLong, 1, -1))
            Case Else
                ' Any target type not listed stops here in debug builds and leaves the target at
                ' its current value.
                Debug.Assert(False)
        End Select
    End Sub

    '-------------------------------------------------------------
    'Score Data for a Particular Trading
    '-------------------------------------------------------------
    Private Sub AssignScore(ByVal bLong As Boolean, _
                              ByVal oDP As INSDP, _
                              ByVal nStartRec As Integer, _
                              ByVal nNumRec As Integer, _
                              ByVal anVotedSig As System.Array, _
                              ByVal anVotedRec As System.Array, _
                              ByRef anScore() As Short, _
                              ByRef afPrediction() As Single, _
                              ByVal afData(,) As Single, _
                              ByVal oSymbol As INSSymbol, _
                              ByRef oSignals As INSVotingSignals, _
                              ByVal tSettings As TypeAnalyzeSettings)


        Dim afActualScore() As Single
        Dim afActualTarget() As Single
        Dim nScore As Single
        Dim nTarget As Single
        Dim nRec As Integer
        Dim afInputs() As Single

        'Cluster
        Dim nNumIndividuals As Integer = 1
        ' A cluster network holds several individuals that are scored separately and then merged;
        ' a non-cluster network has one.
        If moLongNN.Cluster Then nNumIndividuals = moLongNN.NumIndividuals
        Dim nIndividual As Integer
        Dim nSumScore As Single
        Dim nSumTarget As Single
        Dim nCount As Integer
        Dim bSeeded As Boolean
        Dim dDate As Date
        Dim oNeuralNet As CNeuralNetwork
        ' Counts only the inputs that apply to this side, matching how PerformRescale packs
        ' afInputs from index 0.
        Dim nNumInputs As Integer = CountInputs(mcolInputs, bLong)

        ReDim afInputs(nNumInputs)
        Dim anSignalTypes() As Integer = GetSignalTypes(mcolInputs)

        Dim bChildSignalInfoIsEmpty As Boolean
        If oSignals Is Nothing Then
            bChildSignalInfoIsEmpty = True
        Else
            bChildSignalInfoIsEmpty = oSignals.NumChildSignals <= 0

        End If

        ' Score and prediction arrays are indexed by absolute record number, like the target
        ' arrays.
        ReDim afPrediction(nStartRec + nNumRec - 1)
        ReDim anScore(nStartRec + nNumRec - 1)

        ' Actual scores are worked out only for logging and only for non-cluster networks;
        ' otherwise the arrays stay Nothing and the log gets NaN.
        If mbLogScore And Not moLongNN.Cluster Then
            Call CalculateActualScore(oDP, nStartRec + nNumRec - 1, oSymbol, tSettings, Nothing, bLong, anScore, afActualTarget, afActualScore)
        End If

        For nRec = nStartRec To nStartRec + nNumRec - 1
            'Initialize
            nSumScore = 0
            ' Accumulators are reset for each record; if no network is found, nTarget stays 0 and
            ' the record scores 0.
            nSumTarget = 0
            nTarget = 0
            nCount = 0
            bSeeded = False

            'Cycle Through Each Individal (in an ARM3 network)
            For nIndividual = 0 To nNumIndividuals - 1
                'Get Appropriate Network
                oNeuralNet = LoadLocalNetwork(bLong, oSymbol, oDP.Date(nRec), nIndividual, dDate)

                ' Individuals with no matching network, for example a dynamic network whose
                ' collection ended after this date, are skipped.
                If oNeuralNet IsNot Nothing Then
                    anScore(nRec) = 0
                    ' Inputs outside a network's range (when mnIgnoreSamples is on) make the whole
                    ' record unscored for that individual.
                    If PerformRescale(oNeuralNet, afData, bLong, nRec, afInputs) Then
                        ' The network output is scaled to a 0-100 score, and InvRescale of the raw
                        ' output turns it back into target units for afPrediction.
                        nScore = oNeuralNet.RunNetwork(afInputs) * 100
                        ' A NaN output becomes a 0 score and does not add to nCount.
                        If Single.IsNaN(nScore) Then
                            nScore = 0
                        Else
                            afPrediction(nRec) = oNeuralNet.InvRescale(nScore / 100, oNeuralNet.Inputs)

                            'Limit returns
                            If Not mnTargetType = CNeuralNetwork.enuTargetType.enuRange And
                                    Not mnTargetType = CNeuralNetwork.enuTargetType.enuNetRange And
                                    Not mnTargetType = CNeuralNetwork.enuTargetType.enuRangeSignChanges And
                                    Not mnTargetType = CNeuralNetwork.enuTargetType.enuDirectionChanges And
                                    Not mnTargetType = CNeuralNetwork.enuTargetType.enuHurstExponent And
                                    Not mnTargetType = CNeuralNetwork.enuTargetType.enuOmniLanguageFormula And
                                    Not mnTargetType = CNeuralNetwork.enuTargetType.enuTickProfit And
                                    Not mnTargetType = CNeuralNetwork.enuTargetType.enuPositiveTickProfit And
                                    Not mbTargetCutoff Then
                                ' Clamping to 0-100 applies only to profit-style targets (profit,
                                ' APR, direction and the like) and only when the target cutoff is
                                ' off; range and tick targets keep their raw scale.
                                If nScore > 100 Then nScore = 100
                                If nScore < 0 Then nScore = 0
                            End If

                            'Increment Counter
                            nCount += 1
                        End If

                        ' By default the score itself is the value that gets merged; only under
                        ' the internal authorization flag is it replaced by the prediction in
                        ' target units.
                        nTarget = nScore
                        If goSecurity.AuthorizedDalrizaInternal Then
                            If mnTargetType = CNeuralNetwork.enuTargetType.enuRange Or _
                                mnTargetType = CNeuralNetwork.enuTargetType.enuNetRange Or _
                                mnTargetType = CNeuralNetwork.enuTargetType.enuRangeSignChanges Or _
                                mnTargetType = CNeuralNetwork.enuTargetType.enuDirectionChanges Or _
                                mnTargetType = CNeuralNetwork.enuTargetType.enuHurstExponent Or _
                                mnTargetType = CNeuralNetwork.enuTargetType.enuOmniLanguageFormula Or _
                                mnTargetType = CNeuralNetwork.enuTargetType.enuTickProfit Or _
                                mnTargetType = CNeuralNetwork.enuTargetType.enuPositiveTickProfit Then
                                If mnTargetType = CNeuralNetwork.enuTargetType.enuHurstExponent Then
                                    ' Hurst predictions are multiplied by 100 to put them on the
                                    ' score scale.
                                    nTarget = afPrediction(nRec) * 100
                                Else
                                    nTarget = afPrediction(nRec)
                                End If
                            End If

                            If mbTargetCutoff And Not mnTargetType = CNeuralNetwork.enuTargetType.enuHurstExponent Then
                                If mnTargetType = CNeuralNetwork.enuTargetType.enuRange Or _
                                    mnTargetType = CNeuralNetwork.enuTargetType.enuNetRange Or _
                                    mnTargetType = CNeuralNetwork.enuTargetType.enuTickProfit Or _
                                    mnTargetType = CNeuralNetwork.enuTargetType.enuPositiveTickProfit Then
                                    ' With the cutoff on, range and tick targets are divided by
                                    ' the tick multiplier only. Example: prediction 6 with
                                    ' multiplier 2 gives 3.
                                    nTarget = afPrediction(nRec) / mfTickMultiplier
                                Else
                                    ' Other targets are turned into multiples of tick size times
                                    ' the multiplier. Example: prediction 0.5, tick size 0.25,
                                    ' multiplier 2 gives 1; a zero tick size is treated as 0.01.
                                    nTarget = afPrediction(nRec) / (CSng(IIf(oDP.TickSize <> 0, oDP.TickSize, 0.01)) * mfTickMultiplier)
                                End If
                            End If
                        End If

                        If moLongNN.Cluster Then
                            Select Case mnClusterMethod
                                Case enuClusterMethod.enuAverage
                                    ' The average method sums here and divides by nCount after all
                                    ' individuals have run.
                                    nSumScore += nTarget
                                    nSumTarget += afPrediction(nRec)
                                Case enuClusterMethod.enuMinimum
                                    ' The minimum and maximum methods seed from the first scored
                                    ' individual and then fold in each later individual.
                                    nSumScore = IIf(Not bSeeded, nTarget, Math.Min(nSumScore, nTarget))
                                    nSumTarget = IIf(Not bSeeded, afPrediction(nRec), Math.Min(nSumTarget, afPrediction(nRec)))
                                Case enuClusterMethod.enuMaximum
                                    nSumScore = IIf(Not bSeeded, nTarget, Math.Max(nSumScore, nTarget))
                                    nSumTarget = IIf(Not bSeeded, afPrediction(nRec), Math.Max(nSumTarget, afPrediction(nRec)))
                            End Select
                            bSeeded = True
                        End If
                    End If
                End If
            Next nIndividual

            ' Cluster average: the score is the sum divided by nCount and clamped to 0-100.
            ' Example: individuals 40, 60 and 80 give 180/3 = 60. When nCount is 0 the sum is used
            ' unchanged.
            If moLongNN.Cluster Then
                If mnClusterMethod = enuClusterMethod.enuAverage Then
                    anScore(nRec) = Math.Min(Math.Max(0, CShort(IIf(nCount > 0, nSumScore / nCount, nSumScore))), 100)
                    afPrediction(nRec) = IIf(nCount > 0, nSumTarget / nCount, nSumTarget)
                Else
                    anScore(nRec) = nSumScore
                    afPrediction(nRec) = nSumTarget
                End If
            Else
                ' A non-cluster network has one individual, so its last nTarget becomes the score.
                anScore(nRec) = nTarget
            End If

            'Save Data
            If mbLogScore Then
                ' The logged NN score is the last individual's raw score, and the prediction is
                ' the merged one.
                Call LogScore(bLong, oDP, nRec, nScore, afPrediction(nRec), If(afActualScore Is Nothing, Single.NaN, afActualScore(nRec)), If(afActualTarget Is Nothing, Single.NaN, afActualTarget(nRec)), IsVotedRec(nRec, anVotedSig, anVotedRec, bLong))
            End If
        Next nRec
    End Sub

    ''' <summary>
    ''' Builds the network's input vector for one record and returns False if any used input is out
    ''' of the network's range.
    ''' </summary>
    Private Function PerformRescale(ByVal oNeuralNet As CNeuralNetwork, ByVal afData(,) As Single, ByVal bLong As Boolean, ByVal nRec As Integer, ByRef afInputs() As Single) As Boolean
        Dim nInput As Integer
        Dim nIndex As Integer
        Dim anSignalTypes() As Integer = GetSignalTypes(mcolInputs)
        ' Stays True when mnIgnoreSamples is 0, because the range test is skipped.
        PerformRescale = True

        For nInput = 1 To mcolInputs.Count
            ' Inputs marked for both sides always count; long-only or short-only inputs count only
            ' for their own side.
            If anSignalTypes(nInput) = modAITypes.enuAISignalType.enuBoth Or _
                (bLong And anSignalTypes(nInput) = modAITypes.enuAISignalType.enuLong) Or _
                (Not bLong And anSignalTypes(nInput) = modAITypes.enuAISignalType.enuShort) Then

                If mnIgnoreSamples > 0 Then
                    ' The flag is ANDed, so one out-of-range input fails the record, yet every
                    ' remaining input is still rescaled.
                    PerformRescale = PerformRescale And oNeuralNet.IsWithinRange(afData(nInput, nRec), nIndex, mnIgnoreSamples)
                End If

                ' nIndex packs the selected inputs from 0 without gaps, so afInputs lines up with
                ' the network's input order.
                afInputs(nIndex) = oNeuralNet.Rescale(afData(nInput, nRec), nIndex)
                nIndex += 1
            End If
        Next nInput
    End Function

    ''' <summary>
    ''' Appends one CSV line per record to a side-specific text file next to the strategy database.
    ''' </summary>
    Private Sub LogScore(ByVal bLong As Boolean, _
                         ByVal oDP As INSDP, _
                         ByVal nRec As Integer, _
                         ByVal fNNScore As Single, _
                         ByVal fNNTarget As Single, _
                         ByVal fActualScore As Single, _
                         ByVal fActualTarget As Single, _
                         ByVal bIsVotedRec As Boolean)
        'Create File
        Dim sFile As String
        Dim sHeader As String
        Dim sData As String
        Dim bWriteHeader As Boolean
        Dim oFile As System.IO.StreamWriter

        ' Example: strategy Strat.mdb with unique ID A1 logs long scores to Strat_A1-L.txt and
        ' short scores to Strat_A1-S.txt in the same folder.
        sFile = IO.Path.GetDirectoryName(msStrategyPath) & "\" & IO.Path.GetFileNameWithoutExtension(msStrategyPath) & "_" & msUniqueID & IIf(bLong, "-L.txt", "-S.txt")
        sHeader = "Symbol, Date, NN Score, NN Target, Actual Score, Actual Target, Voted Rec"

        ' The header is written only when the file is created, so repeated runs append rows under
        ' one header.
        If FileExists(sFile) = False Then bWriteHeader = True

        ' The file is opened for append and shared for reading and writing, so it can be viewed
        ' while scoring runs.
        oFile = New System.IO.StreamWriter(New System.IO.FileStream(sFile, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.ReadWrite))
        ' CSng of a Boolean writes -1 for a voted record and 0 otherwise.
        sData = oDP.Symbol & ", " & oDP.ArrDate(nRec) & ", " & fNNScore & ", " & fNNTarget & ", " & _
                fActualScore & ", " & fActualTarget & ", " & CSng(bIsVotedRec)
        oFile.AutoFlush = True
        If bWriteHeader Then oFile.WriteLine(sHeader)
        oFile.WriteLine(sData)
        oFile.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the long or short network from the last entry of matNN that matches the individual,
    ''' symbol and date filters, and passes its collection end date back through dEndDate.
    ''' </summary>
    Private Function LoadLocalNetwork(ByVal bLong As Boolean, _
                                      ByVal oSymbol As INSSymbol, _
                                      ByVal dDate As Date, _
                                      ByVal nIndividual As Integer, _
                                      ByRef dEndDate As Date) As CNeuralNetwork
        Dim nSymbol As Integer
        Dim bPerform As Boolean
        Dim sSymbol As String

        If matNN Is Nothing Then Return Nothing 'No networks

        ' The array is scanned from the end, so later entries win. With dynamic networks this
        ' gives the latest one whose data collection ended on or before dDate.
        For nSymbol = matNN.Length - 1 To 0 Step -1
            bPerform = True
            If moLongNN.Cluster Then
                ' For clusters, only entries belonging to the requested individual are considered.
                bPerform = matNN(nSymbol).Individual = nIndividual
            End If
            If bPerform And Not moLongNN.Global Then
                sSymbol = oSymbol.Symbol
                ' The symbol is matched the same way training keys it: futures use the commodity
                ' string.
                If oSymbol.SymbolType = enuSymbolType.enuSymbolTypeFuture Then sSymbol = oSymbol.GetString("Commodity")
                bPerform = bPerform And sSymbol = matNN(nSymbol).Symbol
            End If
            If bPerform And moLongNN.Dynamic Then
                bPerform = bPerform And dDate >= matNN(nSymbol).EndDataCollection
            End If
            If bPerform Then
                dEndDate = matNN(nSymbol).EndDataCollection
                If bLong Then
                    Return matNN(nSymbol).LongNeuralNetwork
                Else
                    Return matNN(nSymbol).ShortNeuralNetwork
                End If
            End If
        Next nSymbol

        ' No match returns Nothing, and AssignScore then skips that individual.
        Return Nothing
    End Function

    ''' <summary>
    ''' Packs usable records into a matrix with inputs as rows and samples as columns, with the
    ''' target in row 0, plus symbol, entry date and exit date text per sample. Returns False when
    ''' no record survives.
    ''' </summary>
    Private Function FormatData(ByVal bLong As Boolean, _
                              ByVal oDP As INSDP, _
                              ByVal oSymbol As INSSymbol, _
                              ByVal nStartRec As Integer, _
                              ByVal nNumRec As Integer, _
                              ByVal anVotedSig As System.Array, _
                              ByVal anVotedRec As System.Array, _
                              ByVal afData(,) As Single, _
                              ByVal afTarget() As Single, _
                              ByVal anBarsInTrade() As Integer, _
                              ByRef afFormatData(,) As Single, _
                              ByRef asInfo(,) As String) As Boolean
        Dim nRec As Integer
        Dim nInput As Integer
        Dim nExportInput As Integer
        Dim nIndex As Integer
        Dim bBadRecord As Boolean
        ' With no voted signals, every record in the range is a candidate; otherwise only voted
        ' records for this side are.
        Dim bAddRecord As Boolean = (anVotedSig Is Nothing)
        Dim nNumInputs As Integer = mcolInputs.Count
        Dim oInput As TypeInput

        '-------------------------------------------------------------
        'Format Data
        'Rows are parameters, columns are samples (opposite of most data we work with)
        '-------------------------------------------------------------
        Dim nNumTrainingInputs As Integer = CountInputs(mcolInputs, bLong)
        ' Sized for the largest possible sample count and trimmed at the end to the samples
        ' actually kept.
        ReDim afFormatData(nNumTrainingInputs, nStartRec + nNumRec)
        ReDim asInfo(2, nStartRec + nNumRec)

        Dim sSymbol As String = oSymbol.Symbol
        If oSymbol.SymbolType = enuSymbolType.enuSymbolTypeFuture Then sSymbol = oSymbol.GetString("Commodity")

        For nRec = nStartRec To nStartRec + nNumRec - 1
            If bAddRecord OrElse IsVotedRec(nRec, anVotedSig, anVotedRec, bLong) Then
                'Ensure there are at least nBarsInTrade days left
                If nRec + anBarsInTrade(nRec) < nStartRec + nNumRec Then
                    '------------------------------------------------------------- 
                    ' Check Columns for Invalid Targets
                    '-------------------------------------------------------------
                    bBadRecord = Single.IsNaN(afTarget(nRec)) Or _
                                 afTarget(nRec) <= Single.MinValue Or _
                                 afTarget(nRec) >= Single.MaxValue
                    ' This writes the target into row 0 of the caller's afData array, since arrays
                    ' are passed by reference even when declared ByVal.
                    afData(0, nRec) = afTarget(nRec)

                    '----------
                    'Populate Target (currently first component)
                    '----------
                    afFormatData(0, nIndex) = afData(0, nRec)

                    '----------
                    'Populate Data
                    '----------
                    nExportInput = 0
                    For nInput = 1 To nNumInputs
                        oInput = DirectCast(mcolInputs(nInput), TypeInput)

                        'Ensure Input is Correct Type
                        If oInput.nSignal <> IIf(bLong, modAITypes.enuAISignalType.enuShort, modAITypes.enuAISignalType.enuLong) Then
                            nExportInput += 1
                            afFormatData(nExportInput, nIndex) = afData(nInput, nRec)

                            If afData(nInput, nRec) <= Single.MinValue Or _
                                afData(nInput, nRec) >= Single.MaxValue Or _
                                Single.IsNaN(afData(nInput, nRec)) Then

                                bBadRecord = True
                            End If
                        End If
                    Next nInput

                    '------------------------------------------------------------- 
                    'Save Symbol and Date Info
                    '-------------------------------------------------------------
                    asInfo(0, nIndex) = sSymbol
                    asInfo(1, nIndex) = DateFormatToUS(oDP.Date(nRec))
                    asInfo(2, nIndex) = DateFormatToUS(oDP.Date(nRec + anBarsInTrade(nRec)))

                    ' A bad record keeps its column index, so the next accepted record overwrites
                    ' that column.
                    If Not bBadRecord Then
                        nIndex += 1
                    End If

                End If
            End If
        Next nRec

        If nIndex = 0 Then Return False

        ' ReDim Preserve can change only the last dimension, which here is the sample column
        ' count.
        ReDim Preserve afFormatData(nNumTrainingInputs, nIndex - 1)
        ReDim Preserve asInfo(2, nIndex - 1)

        Return True
    End Function

    ''' <summary>
    ''' Appends each sample column of afData as one row in the side's data table, with Rec numbers
    ''' continuing after the samples already stored.
    ''' </summary>
    Private Sub SaveDataToTable(ByVal bLong As Boolean, _
                                  ByVal afData(,) As Single, _
                                  ByVal asInfo(,) As String)
        Dim nVar As Integer
        Dim nRec As Integer
        Dim sSQL As String
        Dim nStartRec As Integer
        Dim oData As CADOConnection
        Dim nNumColumns As Integer
        Dim nNumRows As Integer
        Dim sDataTable As String

        oData = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        ' The existing sample count is the base for Rec numbers. Example: with 50 long samples,
        ' the first new column is saved as Rec 51.
        nStartRec = IIf(bLong, mnLongSamples, mnShortSamples)

        'Populate Data
        sDataTable = msUniqueID & IIf(bLong, "_Data-L", "_Data-S")
        sSQL = "INSERT INTO [" & sDataTable & "]"

        ' Row 0 holds the target, so the upper bound of dimension 1 equals the number of input
        ' columns Input1..InputN.
        nNumRows = UBound(afData, 1)
        nNumColumns = UBound(afData, 2)
        sSQL = sSQL & " ([Rec], [Symbol], [Date], [TargetDate], [Target]"
        For nVar = 1 To nNumRows
            sSQL = sSQL & ", [Input" & nVar & "]"
        Next nVar
        sSQL = sSQL & ", [Use]) VALUES ('"

        oData.Open()
        For nRec = 0 To nNumColumns
            ' Rec, symbol and both dates go in as quoted text, with SQLFixup applied to each text
            ' value.
            sDataTable = sSQL & nStartRec + nRec + 1 & "', '" & SQLFixup(asInfo(0, nRec)) & "', '" & SQLFixup(asInfo(1, nRec)) & "', '" & SQLFixup(asInfo(2, nRec)) & "'"

            'Inputs
            For nVar = 0 To nNumRows
                ' Numbers are written through NumericToUS so the decimal format does not depend on
                ' the machine's locale.
                sDataTable = sDataTable & ", " & NumericToUS(afData(nVar, nRec))
            Next nVar

            'Add Use Column
            sDataTable = sDataTable & ", 0)"

            ' One INSERT is run per sample on the single open connection.
            Call oData.ExecuteNonQuery(sDataTable)
        Next nRec
        oData.Close()

        oData.Dispose()
        oData = Nothing
    End Sub

End Class
