' Builds the neural-network voting line for this scoring block, gathers training data for it, and
' shows the probe dialog for one record. Score uploads the inputs, turns long and short network
' outputs into per-record scores, and filters the block's orders or records against the cutoffs.
' It then writes the resulting signals, scores and orders back through the voting-signals object.
' CollectData computes targets over the training period and saves formatted rows for each side
' that is trained. DoVoteProbe runs Score for a single record, recomputes that record's actual
' target, and shows both in frmBlockScoringProbe. CheckVersion upgrades older strategy databases
' one step at a time.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VTReportingEngine110
Imports VTNeuralNetworkSolver110
Imports VelnoMex
Imports VTVBA110
Imports VTGraphs110
Imports VTConsensusMatrixSolver110
Imports VTGeneticAlgorithmSolver110
Imports VTIndicators110
Imports VTStops110

Imports System.IO
Imports System.Globalization.CultureInfo
Imports System.Runtime.InteropServices
Imports VTLanguage110

Partial Public Class CBlockScoring
    Inherits ZenveLor.CStrategyBlockBase

#Region "  ""> MEMBER VARIABLES"

    'Voting

    'Targeting

    'Stop Targeting


#End Region

#Region "  ""> PROPERTIES"
#End Region

#Region "  ""> METHODS"
#Region "  ""> INTERFACE IMPLEMENTATION"

    ''' <summary>
    ''' Scores records nStartRec to nStartRec+nNumRec-1 and publishes the vote line. When oProbe is
    ''' given, it also fills nSignalProbe, nScoreProbe and fPrediction for oProbe.Rec and swaps
    ''' oProbe for the side-specific probe.
    ''' </summary>
    Private Sub Score(ByVal oDP As ZenveLor.CNSDPBase, _
                      ByVal nStartRec As Integer, _
                      ByVal nNumRec As Integer, _
                      ByVal tSettings As ZenveLor.TypeAnalyzeSettings, _
                      ByVal oSignals As INSVotingSignals, _
                      ByVal nPeriodicity As enuPeriodicity, _
                      ByVal oSymbol As INSSymbol, _
                      ByRef nSignalProbe As enuSignals, _
                      ByRef nScoreProbe As Integer, _
                      ByRef fPrediction As Single, _
                      ByRef oProbe As CAIProbe, _
                      ByRef anScoreLong() As Short, _
                      ByRef anScoreShort() As Short)
        Dim afFinalLongScore As Single(,)

        ' While the long network is data mining, nothing is scored and no ByRef output is touched.
        If moLongNN.DataMining Then Exit Sub

        Dim afLongScoreActual() As Single
        Dim afShortScoreActual() As Single

        ' The arrays are sized to the last scored record so they can be indexed by absolute record
        ' number. Records before nStartRec stay 0.
        ReDim anScoreLong(nStartRec + nNumRec - 1)
        ReDim anScoreShort(nStartRec + nNumRec - 1)
        ReDim afLongScoreActual(nStartRec + nNumRec - 1)
        ReDim afShortScoreActual(nStartRec + nNumRec - 1)

        Dim anSigRec() As Integer, anExecRec() As Integer

        Dim aoOrders() As ZenveLor.COrderStrategy = Nothing
        ' An unauthorized symbol type still gets an empty vote line, so earlier signals are
        ' cleared rather than left in place.
        If Not goSecurity.AuthorizedARM2(oDP.SymbolType) Then
            oSignals.SetVoteLine(nPeriodicity, oDP.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
            Exit Sub
        End If

        ' Backfill mode covers the case with no parent signals (oSignals is Nothing, or it has no
        ' child signals). Every record in the range is then a candidate; otherwise only records
        ' voted by the children are.
        Dim bBackfill As Boolean
        If oSignals Is Nothing Then
            bBackfill = True
        Else
            oSignals.VotedSignals(nPeriodicity, oDP.Compression, anExecRec, anSigRec, Nothing, Nothing)
            oSignals.GetOrders(nPeriodicity, oDP.Compression, aoOrders)

            bBackfill = (oSignals.NumChildSignals <= 0)
        End If

        ' A side counts as training unless the long network is set to train for the opposite side
        ' only. A network trained for both sides enables both flags.
        Dim bLongTraining As Boolean = (moLongNN.TrainFor <> VTNeuralNetworkSolver110.CNeuralNetwork.enuTrainFor.enuShort)
        Dim bShortTraining As Boolean = (moShortNN.TrainFor <> VTNeuralNetworkSolver110.CNeuralNetwork.enuTrainFor.enuLong)

        ' With children present but no voted signal records, there is nothing to filter, so the
        ' method returns before uploading data.
        If Not bBackfill And anSigRec Is Nothing Then Exit Sub

        Dim oProbeL As VelnoMex.CAIProbe
        Dim oProbeS As VelnoMex.CAIProbe
        ' The two per-side probes share the requested record and are filled by UploadData. One of
        ' them later replaces oProbe.
        If Not oProbe Is Nothing Then
            oProbeL = New VelnoMex.CAIProbe
            oProbeL.Rec = oProbe.Rec
            oProbeS = New VelnoMex.CAIProbe
            oProbeS.Rec = oProbe.Rec
        End If

        ' UploadData evaluates the inputs over the range into afFinalLongScore. Score is used only
        ' when that matrix comes back non-empty.
        modAIUtils.UploadData(mcolInputs, oDP, nStartRec, nNumRec, msVBARootName & "Input", afFinalLongScore, Nothing, modAITypes.enuAIType.enuNeuralNetwork, False, mcolTimeframes, oProbeL, oProbeS)

        Dim bUseLongData As Boolean = (afFinalLongScore IsNot Nothing)
        Dim bUseShortData As Boolean = (afFinalLongScore IsNot Nothing)


        ' AssignScore fills the Short score array and the Single actual array for each side. The
        ' cutoff tests below read one or the other depending on mbTargetCutoff.
        If bLongTraining AndAlso bUseLongData Then
            AssignScore(True, oDP, nStartRec, nNumRec, anExecRec, anSigRec, anScoreLong, afLongScoreActual, afFinalLongScore, oSymbol, oSignals, tSettings)
        End If
        If bShortTraining AndAlso bUseShortData Then
            AssignScore(False, oDP, nStartRec, nNumRec, anExecRec, anSigRec, anScoreShort, afShortScoreActual, afFinalLongScore, oSymbol, oSignals, tSettings)
        End If

        Dim aoVotedOrders() As ZenveLor.COrderStrategy = Nothing

        Dim anSignalRecs() As Integer = Nothing
        Dim anSignalEvents() As Integer = Nothing
        Dim nNumSignals As Integer
        Dim nNumOrders As Integer
        Dim bProbeLong As Boolean
        ' When orders exist, whole orders are kept or dropped by FilterByOrder. A kept order adds
        ' its entry signal and the signals at its entry, signal-exit and, if different, exit
        ' records.
        If Not aoOrders Is Nothing Then
            For Each oOrder As ZenveLor.COrderStrategy In aoOrders
                If modAIUtils.FilterByOrder(oOrder, afLongScoreActual, anScoreLong, afShortScoreActual, anScoreShort, Me.mbTargetCutoff, mfLongCutoff, mfShortCutoff) Then
                    Call modAIUtils.AddSignal(oOrder.nSigEntryRec, oOrder.bLong, anSignalRecs, anSignalEvents, nNumSignals)
                    Call modAIUtils.AddSignalFromOrder(anSigRec, anExecRec, oOrder.nEntryRec, oOrder.nEntryExecution, anSignalRecs, anSignalEvents, nNumSignals)
                    Call modAIUtils.AddSignalFromOrder(anSigRec, anExecRec, oOrder.nSigExitRec, oOrder.nExitExecution, anSignalRecs, anSignalEvents, nNumSignals)
                    If oOrder.nSigExitRec <> oOrder.nExitRec Then Call modAIUtils.AddSignalFromOrder(anSigRec, anExecRec, oOrder.nExitRec, oOrder.nExitExecution, anSignalRecs, anSignalEvents, nNumSignals)
                    ' Kept orders are collected one slot at a time. Each is stamped with the
                    ' side's score at its signal-entry record in nADV.
                    ReDim Preserve aoVotedOrders(0 To nNumOrders)
                    aoVotedOrders(nNumOrders) = oOrder
                    If oOrder.bLong Then
                        aoVotedOrders(nNumOrders).nADV = anScoreLong(oOrder.nSigEntryRec)
                    Else
                        aoVotedOrders(nNumOrders).nADV = anScoreShort(oOrder.nSigEntryRec)
                    End If
                    nNumOrders += 1
                    ' Once the probed record's order is reached, the loop stops, so orders after
                    ' it are not added to the vote line.
                    If Not oProbe Is Nothing Then
                        If oProbe.Rec = oOrder.nSigEntryRec Then
                            bProbeLong = oOrder.bLong
                            Exit For
                        End If
                    End If
                End If
            Next
        Else
            ' Without orders, each record is tested against the cutoffs. mbTargetCutoff selects
            ' the actual value instead of the integer score.
            For n As Integer = nStartRec To nStartRec + nNumRec - 1
                If bBackfill Then
                    Dim bMeetsLongTarget As Boolean = (bLongTraining AndAlso (CSng(IIf(Me.mbTargetCutoff, afLongScoreActual(n), anScoreLong(n))) >= mfLongCutoff))
                    Dim bMeetsShortTarget As Boolean = (bShortTraining AndAlso (CSng(IIf(Me.mbTargetCutoff, afShortScoreActual(n), anScoreShort(n))) >= mfShortCutoff))

                    ' When both sides pass, the larger value wins and ties go long. For example,
                    ' with both cutoffs at 60, a long score of 70 and a short of 65 give a long
                    ' signal, while 60 and 60 also give long.
                    If bMeetsLongTarget AndAlso (Not bMeetsShortTarget OrElse CBool(IIf(Me.mbTargetCutoff, afLongScoreActual(n) >= afShortScoreActual(n), anScoreLong(n) >= anScoreShort(n)))) Then
                        Call modAIUtils.AddSignal(n, True, anSignalRecs, anSignalEvents, nNumSignals)

                        If Not oProbe Is Nothing Then
                            If oProbe.Rec = n Then
                                bProbeLong = True
                                Exit For
                            End If
                        End If
                    ElseIf bMeetsShortTarget Then
                        Call modAIUtils.AddSignal(n, False, anSignalRecs, anSignalEvents, nNumSignals)

                        If Not oProbe Is Nothing Then
                            If oProbe.Rec = n Then
                                Exit For
                            End If
                        End If
                    End If
                Else
                    ' With parent signals, a record is considered only on the side its parent
                    ' voted. The long check comes first, so a record voted both ways is only
                    ' tested long.
                    If modAIUtils.IsVotedRec(n, anExecRec, anSigRec, True) Then
                        If bLongTraining Then
                            If CSng(IIf(Me.mbTargetCutoff, afLongScoreActual(n), anScoreLong(n))) >= mfLongCutoff Then
                                Call modAIUtils.AddSignal(n, True, anSignalRecs, anSignalEvents, nNumSignals)

                                If Not oProbe Is Nothing Then
                                    If oProbe.Rec = n Then
                                        bProbeLong = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    ElseIf modAIUtils.IsVotedRec(n, anExecRec, anSigRec, False) Then
                        If bShortTraining Then
                            If CSng(IIf(Me.mbTargetCutoff, afShortScoreActual(n), anScoreShort(n))) >= mfShortCutoff Then
                                Call modAIUtils.AddSignal(n, False, anSignalRecs, anSignalEvents, nNumSignals)

                                If Not oProbe Is Nothing Then
                                    If oProbe.Rec = n Then
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next n
        End If


        ' Backfill with no signals object ends here, with the scores left in the ByRef arrays.
        If oSignals Is Nothing Then Exit Sub
        If anSignalEvents Is Nothing Then
            oSignals.SetVoteLine(nPeriodicity, oDP.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
        Else
            ' The count is one more than the upper bound of the event array. The parentheses pass
            ' the arrays by value, so SetVoteLine cannot reassign the local array variables.
            oSignals.SetVoteLine(nPeriodicity, oDP.Compression, oDP.NumRec, UBound(anSignalEvents) + 1, (anSignalRecs), (anSignalEvents), (anScoreLong), (anScoreShort))
            If Not aoVotedOrders Is Nothing Then
                oSignals.SetOrders(nPeriodicity, oDP.Compression, aoVotedOrders.Length, aoVotedOrders)
            End If

            If oProbe Is Nothing Then Exit Sub
            ' Probe results are reported only if the probed record ended up with a signal on the
            ' side found in the loops above.
            If modAIUtils.IsVotedRec(oProbe.Rec, anSignalRecs, anSignalEvents, bProbeLong) Then
                oProbe.LongSig = bProbeLong
                nSignalProbe = CType(IIf(oProbe.LongSig, ZenveLor.enuSignals.enuSignalsLong, ZenveLor.enuSignals.enuSignalsShort), ZenveLor.enuSignals)
                If bLongTraining AndAlso oProbe.LongSig Then
                    ' The caller's probe is replaced by the per-side probe that UploadData filled.
                    ' The prediction is the side's actual value and the score is its integer score
                    ' at that record.
                    oProbe = oProbeL
                    fPrediction = afLongScoreActual(oProbe.Rec)
                    nScoreProbe = anScoreLong.GetValue(oProbe.Rec)
                ElseIf bShortTraining Then
                    oProbe = oProbeS
                    fPrediction = afShortScoreActual(oProbe.Rec)
                    nScoreProbe = anScoreShort.GetValue(oProbe.Rec)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gathers training rows for each trained side. It computes the range, uploads inputs,
    ''' calculates targets, formats the data and saves it to the side's table.
    ''' </summary>
    Private Sub CollectData(ByVal oDP As ZenveLor.COTDPBase, _
                            ByVal oSymbol As ZenveLor.INSSymbol, _
                            ByVal lStartRec As Integer, _
                            ByVal lNumRec As Integer, _
                            ByVal tSettings As ZenveLor.TypeAnalyzeSettings, _
                            ByVal oSignals As ZenveLor.INSVotingSignals, _
                            ByVal oResult As ZenveLor.CVotingResultBase)
        Dim afFinalLongScore(,) As Single
        Dim afFinalLTScore(,) As Single
        Dim asFinalLTStrings(,) As String

        Dim nWUStartRec As Integer
        Dim nWUNumRec As Integer

        ' Works out the warm-up-adjusted training period from the long network's settings. That
        ' period is used whenever the network is not dynamic.
        modAIUtils.GetTrainingPeriod(False, Nothing, moLongNN, Nothing, oDP, lStartRec, lNumRec, tSettings, moLongNN.WarmUp, nWUStartRec, nWUNumRec)

        Dim anSigRec() As Integer, anExecRec() As Integer
        Dim anOrderSignal() As Short = Nothing, anOrderExec() As Short = Nothing

        ' The order exec and signal arrays returned here are passed to CalculateTarget. The signal
        ' and exec record arrays are passed to FormatData.
        oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anExecRec, anSigRec, anOrderExec, anOrderSignal)

        Dim nStartRec As Integer
        Dim nNumRec As Integer

        ' A dynamic network starts right after its warm-up bars and runs to the end of lNumRec.
        ' For example, with WarmUp 50 and lNumRec 1000, records 50 to 999 are used.
        If moLongNN.Dynamic Then
            nStartRec = moLongNN.WarmUp
            nNumRec = lNumRec - nStartRec
        Else
            nStartRec = nWUStartRec
            nNumRec = nWUNumRec
        End If

        ' If the input upload fails, no targets are calculated and nothing is saved for either
        ' side.
        If Not modAIUtils.UploadData(mcolInputs, oDP, nStartRec, nNumRec, msVBARootName & "Input", afFinalLongScore, Nothing, modAITypes.enuAIType.enuNeuralNetwork, False, mcolTimeframes, Nothing, Nothing) Then Exit Sub

        If Me.moLongNN.TrainFor <> VTNeuralNetworkSolver110.CNeuralNetwork.enuTrainFor.enuShort Then
            Dim afLongScoreActual() As Single = Nothing
            Dim afLongTargetActual() As Integer = Nothing

            CalculateTarget(True, oDP, oSymbol, nStartRec, nNumRec, afLongScoreActual, afLongTargetActual, tSettings, oResult, anOrderExec, anOrderSignal)

            ' Rows are saved only when FormatData succeeds. afFinalLTScore and asFinalLTStrings
            ' are then reused for the short pass.
            If FormatData(True, oDP, oSymbol, nStartRec, nNumRec, anExecRec, anSigRec, afFinalLongScore, afLongScoreActual, afLongTargetActual, afFinalLTScore, asFinalLTStrings) Then
                SaveDataToTable(True, afFinalLTScore, asFinalLTStrings)
            End If
        End If

        If Me.moShortNN.TrainFor <> VTNeuralNetworkSolver110.CNeuralNetwork.enuTrainFor.enuLong Then
            Dim afShortTargetActual() As Integer = Nothing
            Dim afShortScoreActual() As Single = Nothing

            CalculateTarget(False, oDP, oSymbol, nStartRec, nNumRec, afShortScoreActual, afShortTargetActual, tSettings, oResult, anOrderExec, anOrderSignal)

            If FormatData(False, oDP, oSymbol, nStartRec, nNumRec, anExecRec, anSigRec, afFinalLongScore, afShortScoreActual, afShortTargetActual, afFinalLTScore, asFinalLTStrings) Then
                SaveDataToTable(False, afFinalLTScore, asFinalLTStrings)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fills afActualValue and afActualScore for records 0 to nEndRec, using the network trained
    ''' for each record's date. Records with no network or a NaN target keep 0.
    ''' </summary>
    Private Sub CalculateActualScore(ByVal oDP As ZenveLor.INSDP, _
                                     ByVal nEndRec As Integer, _
                                     ByVal oSymbol As ZenveLor.INSSymbol, _
                                     ByVal tSettings As ZenveLor.TypeAnalyzeSettings, _
                                     ByVal oResult As ZenveLor.CVotingResultBase, _
                                     ByVal bLong As Boolean, _
                                     ByVal anScore() As Short, _
                                     ByRef afActualValue() As Single, _
                                     ByRef afActualScore() As Single)
        ' Arrays are sized nEndRec+1 so record nEndRec itself is included.
        Dim afLongTargetValue(nEndRec) As Single
        Dim afTargetRec(nEndRec) As Integer
        afActualValue = New Single(nEndRec) {}
        afActualScore = New Single(nEndRec) {}
        tSettings.bOptimized = True


        Dim nLastLoadDate As System.DateTime
        ' Stop and trade-plan settings are read from the strategy's ini once, before the loop, and
        ' the ini is released right away.
        Dim oIni As New CIni(msStrategyPath, Me.msUniqueID)

        modAIUtils.InitStops(oIni, Me.msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, True)

        oIni.Dispose()
        oIni = Nothing


        'Loads networks and calculates target for each record
        For n As Integer = 0 To nEndRec
            Dim oNN As CNeuralNetwork

            ' The network is looked up by the record's date, so different records may be scored by
            ' different locally trained networks.
            oNN = LoadLocalNetwork(bLong, oSymbol, oDP.Date(n), 0, nLastLoadDate)

            If oNN IsNot Nothing Then
                CalculateTargetPerRecord(bLong, oDP, oSymbol, n, afTargetRec, afActualValue, tSettings, oResult, anScore, anScore)
                If Not Single.IsNaN(afActualValue(n)) Then
                    ' Positive tick-profit targets are scaled by 100, so 0.42 becomes 42. The
                    ' listed target types are kept as is. Any other type is rescaled through the
                    ' loaded network and then scaled by 100.
                    If Me.mnTargetType = CNeuralNetwork.enuTargetType.enuPositiveTickProfit Then
                        afActualScore(n) = afActualValue(n) * 100
                    ElseIf Me.mnTargetType = CNeuralNetwork.enuTargetType.enuRange Or _
                        Me.mnTargetType = CNeuralNetwork.enuTargetType.enuNetRange Or _
                        Me.mnTargetType = CNeuralNetwork.enuTargetType.enuTickProfit Or _
                        Me.mnTargetType = CNeuralNetwork.enuTargetType.enuExcursion Or _
                        Me.mnTargetType = CNeuralNetwork.enuTargetType.enuProfit Or _
                        Me.mnTargetType = CNeuralNetwork.enuTargetType.enuDirection Or _
                        Me.mnTargetType = CNeuralNetwork.enuTargetType.enuDirectionChanges Or _
                        Me.mnTargetType = CNeuralNetwork.enuTargetType.enuRangeSignChanges Then
                        afActualScore(n) = afActualValue(n)
                    Else
                        afActualScore(n) = oNN.Rescale(afActualValue(n), oNN.Inputs) * 100
                    End If
                End If
            End If
        Next n
    End Sub

    Public Sub DoAssistant(ByVal oDP As ZenveLor.INSDP, ByVal oResult As ZenveLor.CVotingResultBase)
        Dim s As String = String.Empty

        ' The filter runs before the catch. FilterNativeException fills s with native exception
        ' details, and only exceptions it accepts are logged here.
        Try

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), s)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows the probe dialog for one record. The record must lie within the data; otherwise the
    ''' method returns silently.
    ''' </summary>
    Public Sub DoVoteProbe(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal nRec As Integer, ByVal oSymbol As ZenveLor.INSSymbol, ByVal oResult As ZenveLor.CVotingResultBase)
        Dim s As String = String.Empty

        Try
            If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub

            Dim afActualScore() As Single = Nothing, afActualTarget() As Single = Nothing

            Dim anScoreLong() As Short = Nothing, anScoreShort() As Short = Nothing
            Dim anOrderExec() As Short = Nothing, anOrderSignal() As Short = Nothing

            Dim bLongExists As Boolean
            Dim bShortExists As Boolean
            Dim bLongTrained As Boolean
            Dim bShortTrained As Boolean
            Dim bLongLocal As Boolean
            Dim bShortLocal As Boolean
            Dim nScoreProbe As Integer
            Dim fPrediction As Single
            Dim dtTradeDate As Date
            Dim nSignalProbe As ZenveLor.enuSignals
            Dim sInfo As String = Nothing
            Dim sLongInfo As String = Nothing
            Dim sShortInfo As String = Nothing
            Dim oNN As CNeuralNetwork

            ' Opens the strategy file as a Jet database to ask which networks exist for this
            ' block. The connection is closed and disposed right after the check.
            Dim oConn As New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & Me.msStrategyPath)

            oConn.Open()
            moLongNN.CheckNetworkExistance(oConn, Me.msUniqueID, bLongExists, bShortExists, bLongTrained, bShortTrained, bLongLocal, bShortLocal)
            oConn.Close()
            oConn.Dispose()

            ' With neither side's network present, the user is told and no scoring is done.
            If Not bLongExists And Not bShortExists Then
                MsgBox(ZenveLor.modLocalize.TL("No trained network!"), _
                       MsgBoxStyle.Exclamation, _
                       ZenveLor.modLocalize.TL("Neural Network Probe"))
                Exit Sub
            End If

            Dim oProbe As New CAIProbe
            Dim tSettings As ZenveLor.TypeAnalyzeSettings = Nothing

            oProbe.Rec = nRec
            ' Scores every record so that vote filtering matches the full run. The probe makes
            ' Score stop collecting signals at nRec and return the probe values.
            Score(oDP, 0, oDP.NumRec, tSettings, oSignals, oDP.Periodicity, oSymbol, nSignalProbe, nScoreProbe, fPrediction, oProbe, anScoreLong, anScoreShort)
            ' If no signal was found for the record, nSignalProbe keeps its default and the probe
            ' is treated as short.
            oProbe.LongSig = CBool(IIf(nSignalProbe = ZenveLor.enuSignals.enuSignalsLong, True, False))

            If oProbe.AIResults.Count = 0 Then Exit Sub
            Dim nInputCount As Integer
            ' mcolInputs is 1-based while AIResults is 0-based. nInputCount advances only for
            ' inputs used by the probed side, keeping the two aligned.
            For n As Integer = 0 To Me.mcolInputs.Count - 1
                With CType(mcolInputs.Item(n + 1), modAIUtils.TypeInput)

                    If (oProbe.LongSig And Not .nSignal = VelnoMex.modAITypes.enuAISignalType.enuShort) Or _
                    (Not oProbe.LongSig And Not .nSignal = VelnoMex.modAITypes.enuAISignalType.enuLong) Then
                        If CType(mcolInputs.Item(n + 1), modAIUtils.TypeInput).nType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary Then
                            oProbe.AIResults.Item(nInputCount).BoolOperator = True
                        Else
                            oProbe.AIResults.Item(nInputCount).BoolOperator = False
                        End If
                        nInputCount += 1
                    End If
                End With
            Next


            Dim anSigEvent() As Integer = Nothing, anSigRec() As Integer = Nothing

            ' Only the order exec and signal arrays are used after this call. The long side passes
            ' the exec array to CalculateActualScore and the short side passes the signal array.
            oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anSigEvent, anSigRec, anOrderExec, anOrderSignal)

            If nSignalProbe = ZenveLor.enuSignals.enuSignalsLong Then
                ' Computes actual values only up to nRec, because the dialog shows just that
                ' record.
                CalculateActualScore(oDP, nRec, oSymbol, tSettings, oResult, True, anOrderExec, afActualTarget, afActualScore)
                ' The same date variable given to LoadLocalNetwork is then passed to
                ' GetNetworkInfo for the description of the network used.
                oNN = LoadLocalNetwork(True, oSymbol, oDP.Date(nRec), 0, dtTradeDate)
                If oNN Is Nothing Then
                    MsgBox(ZenveLor.modLocalize.TL("No trained network!"), _
                       MsgBoxStyle.Exclamation, _
                       ZenveLor.modLocalize.TL("Neural Network Probe"))
                    Exit Sub
                End If

                moLongNN.GetNetworkInfo(Me.msStrategyPath, Me.msUniqueID, oDP.Symbol, dtTradeDate, 0, bLongExists, bShortExists, sInfo, sShortInfo, oNN, Nothing)
            Else
                CalculateActualScore(oDP, nRec, oSymbol, tSettings, oResult, False, anOrderSignal, afActualTarget, afActualScore)
                oNN = LoadLocalNetwork(False, oSymbol, oDP.Date(nRec), 0, dtTradeDate)
                If oNN Is Nothing Then
                    MsgBox(ZenveLor.modLocalize.TL("No trained network!"), _
                       MsgBoxStyle.Exclamation, _
                       ZenveLor.modLocalize.TL("Neural Network Probe"))
                    Exit Sub
                End If
                moShortNN.GetNetworkInfo(Me.msStrategyPath, Me.msUniqueID, oDP.Symbol, dtTradeDate, 0, bLongExists, bShortExists, sLongInfo, sInfo, Nothing, oNN)
            End If


            ' For a cluster, the per-network description is replaced with a summary naming the
            ' number of individuals.
            If Me.moLongNN.Cluster Then
                sInfo = "A cluster of " & Me.moLongNN.NumIndividuals & " neural networks was trained." & vbCrLf & _
                    "Cluster score and prediction are displayed."
            End If

            ' The dialog receives the probe's signal, score and prediction together with the
            ' actual target and the integer-truncated actual score at nRec.
            Dim oFrm As New frmBlockScoringProbe(nSignalProbe, _
                                                 nScoreProbe, _
                                                 Me.mcolInputs, _
                                                 sInfo, _
                                                 Me.mnTargetType, _
                                                 Me.moStopNBar, _
                                                 Me.moStopNPP, _
                                                 oProbe, _
                                                 fPrediction, _
                                                 afActualTarget(nRec), _
                                                 CInt(afActualScore(nRec)))

            oFrm.ShowDialog()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), s)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & s, False)
        End Try
    End Sub

    'Updates strategy version
    Private Sub CheckVersion(ByVal oIni As VelnoMex.CIni, ByVal oConn As VelnoMex.CADOConnection)
        Dim sVer As String

        ' Each block below matches the stored label, converts the database, and saves the next
        ' label. A strategy at an older label is therefore carried through every later step in one
        ' call. A missing or unknown label matches none of them.
        Call modSDK.UpdateVersion(oIni)

        sVer = oIni.LoadData("General", "StrategyVersion", "")

        If String.Compare(sVer, "2004 R1", True) = 0 Then
            Call ConvertFrom2004R1to2004R2(oConn)
            sVer = "2004 R2"
            oIni.SaveData("General", "StrategyVersion", sVer)
        End If

        If String.Compare(sVer, "2004 R2", True) = 0 Then
            Call ConvertFrom2004R2to2004R3(oConn)
            sVer = "2004 R3"
            oIni.SaveData("General", "StrategyVersion", sVer)
        End If

        If String.Compare(sVer, "2004 R3", True) = 0 Then
            Call ConvertFrom2004R3to2005R1(oConn)
            sVer = "2005 R1"
            oIni.SaveData("General", "StrategyVersion", sVer)
        End If

        If String.Compare(sVer, "2005 R1", True) = 0 Then
            Call ConvertFrom2005R1to2005R2E(oConn)
            sVer = "2005 R2E"
            oIni.SaveData("General", "StrategyVersion", sVer)
        End If

        If String.Compare(sVer, "2005 R2E", True) = 0 Then
            Call ConvertFrom2005R2Eto2006R1(oConn, oIni)
            sVer = "2006 R1"
            oIni.SaveData("General", "StrategyVersion", sVer)
        End If

        If String.Compare(sVer, "2006 R1", True) = 0 Then
            Call ConvertFrom2006R1to2007R3A(oConn)
            sVer = "2007 R3A"
            oIni.SaveData("General", "StrategyVersion", sVer)
        End If

        If String.Compare(sVer, "2007 R3A", True) = 0 Then
            Call ConvertFrom2007R3Ato2007R4O(oConn)
            sVer = "2007 R4O"
            oIni.SaveData("General", "StrategyVersion", sVer)
        End If

        If String.Compare(sVer, "2007 R4O", True) = 0 Then
            modAIUtils.ConvertTo2011R3G(oConn, msUniqueID & INPUTS_TABLE)
            sVer = "2011 R3G"
            oIni.SaveData("General", "StrategyVersion", sVer)
        End If
    End Sub
    ''' <summary>
    ''' Adds NumBarsAgo1 set to 0, then moves NumBarsAgo into a new NumBarsAgo2 column and drops the
    ''' old one. If either new column already exists, only a log line is written and the rest of
    ''' this conversion is skipped.
    ''' </summary>
    Private Sub ConvertFrom2004R1to2004R2(ByVal oConn As VelnoMex.CADOConnection)
        Dim sTable As String

        sTable = msUniqueID & "_Inputs"
        If oConn.FieldExists(sTable, "NumBarsAgo1") Then
            ZenveLor.modOTError.Log("ConvertFrom2004R1to2004R2: field NumBarsAgo1 already exists in " & sTable)
            Exit Sub
        End If
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [NumBarsAgo1] TEXT(255) NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [NumBarsAgo1] = 0")
        If oConn.FieldExists(sTable, "NumBarsAgo2") Then
            ZenveLor.modOTError.Log("ConvertFrom2004R1to2004R2: field NumBarsAgo2 already exists in " & sTable)
            Exit Sub
        End If
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [NumBarsAgo2] TEXT(255) NOT NULL")
        ' The values are copied into the new column before the old column is dropped, so no data
        ' is lost.
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [NumBarsAgo2] = [NumBarsAgo]")
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] DROP [NumBarsAgo]")
    End Sub
    ''' <summary>
    ''' Adds Symbol and Timeframe columns to the measurements table and a Normalization column to
    ''' the inputs table, each filled with a default. If a column already exists, the rest of this
    ''' conversion is skipped after logging.
    ''' </summary>
    Private Sub ConvertFrom2004R2to2004R3(ByVal oConn As VelnoMex.CADOConnection)
        Dim sTable As String
        Dim sSymbol As String

        sSymbol = ""

        sTable = msUniqueID & "_Measurements"
        If oConn.FieldExists(sTable, "Symbol") Then
            ZenveLor.modOTError.Log("ConvertFrom2004R2to2004R3: field Symbol already exists in " & sTable)
            Exit Sub
        End If
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Symbol] TEXT(255) NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Symbol] = ''" & sSymbol)

        If oConn.FieldExists(sTable, "Timeframe") Then
            ZenveLor.modOTError.Log("ConvertFrom2004R2to2004R3: field Timeframe already exists in " & sTable)
            Exit Sub
        End If
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Timeframe] INT NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Timeframe] = 0")

        sTable = msUniqueID & "_Inputs"
        If oConn.FieldExists(sTable, "Normalization") Then
            ZenveLor.modOTError.Log("ConvertFrom2004R2to2004R3: field Normalization already exists in " & sTable)
            Exit Sub
        End If
        oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Normalization] TEXT(255) NOT NULL")
        oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Normalization] = ''" & sSymbol)
    End Sub
    
#End Region
#End Region
End Class
