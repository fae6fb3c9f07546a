' Collects training samples, trains the consensus matrices and scores bars for the block defined
' in CBlockConsensus.vb. Collection goes CollectData → CalculateTarget → FormatData →
' SaveDataToTable, adding rows to "<id>_Data-L" and "<id>_Data-S". TrainPerSymbol (local mode) or
' Train (global mode) runs frmMatrixRun; PerformFinalTasks then saves the window and loads the new
' matrices through LoadNetworksFromDB. Score runs AssignScore for each side (LoadLocalMatrix,
' PerformRescale, RunFuzzyLogic, RescaleScore), applies the cutoffs and publishes the vote line.
' The rest are probe, schema and version helpers.
Imports System.Math
Imports System.IO
Imports ZenveLor
Imports VelnoMex
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports ZenveLor.modAutoML
Imports VelnoMex.modAppUtils
Imports VelnoMex.modUtility
Imports VelnoMex.CADOConnection
Imports ZenveLor.modMain
Imports VelnoMex.modDBUtils
Imports VelnoMex.modAITypes
Imports VTConsensusMatrixSolver110
Imports VTConsensusMatrixSolver110.CMatrix

Partial Public Class CBlockConsensus

#Region "Analysis"
    ''' <summary>
    ''' Prepares a collection run. It reloads the stops, deletes old results unless Collect is set,
    ''' and counts existing samples.
    ''' </summary>
    Private Sub InitializeDataCollection()
        Dim oIni As CIni
        oIni = New CIni(msStrategyPath, msUniqueID)
        Call InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, True)
        oIni.Dispose()
        oIni = Nothing

        If mbCollect = False Then
            ' Without Collect, each collection run starts from an empty result set.
            CMatrix.DeleteResults(msStrategyPath, msUniqueID, False)
        End If

        'Check for last collected date:
        Call CountSamples(True, mnLongSamples)
        Call CountSamples(False, mnShortSamples)
        ' With no samples on either side, collection counts as incomplete and the date window is
        ' reset, so PerformDataCollection can widen it again.
        If mnLongSamples = 0 And mnShortSamples = 0 Then
            mbDataCollectionComplete = False
            mdTrainDateStart = Today
            mdTrainDateEnd = #1/1/1970#
        End If
    End Sub

    ''' <summary>
    ''' Collects samples for one symbol. CountSamples returns True only when its side is enabled and
    ''' the data table is missing, so each table is created once, sized for that side's number of
    ''' inputs. The window is then widened to cover the period GetTrainingPeriod chose.
    ''' </summary>
    Private Sub PerformDataCollection(ByVal oDP As CNSDPBase, _
                                     ByVal lStartRec As Integer, _
                                     ByVal lNumRec As Integer, _
                                     ByVal tSettings As TypeAnalyzeSettings, _
                                     ByVal oSymbol As INSSymbol, _
                                     ByVal oResult As CVotingResultBase, _
                                     ByVal oSignals As CVotingSignalsBase)
        If CountSamples(True, mnLongSamples) Then
            CreateDataTable(CountInputs(mcolInputs, True), True)
        End If
        If CountSamples(False, mnShortSamples) Then
            CreateDataTable(CountInputs(mcolInputs, False), False)
        End If

        CollectData(CType(oDP, COTDPBase), oSymbol, lStartRec, lNumRec, tSettings, oSignals, oResult)

        Dim lTrainBy As Integer
        Dim lNumber As Integer

        ' Fills lTrainBy (first record) and lNumber (record count) of the training period, using
        ' the long matrix's WarmUp.
        Call GetTrainingPeriod(False, Nothing, Nothing, moLongMatrix, oDP, lStartRec, lNumRec, tSettings, moLongMatrix.WarmUp, lTrainBy, lNumber)

        If oDP.Date(lTrainBy) < mdTrainDateStart Then
            mdTrainDateStart = oDP.Date(lTrainBy)
        End If
        ' With no records in the period, the end date is left unchanged.
        If lNumber > 0 Then
            If oDP.Date(lTrainBy + lNumber) > mdTrainDateEnd Then
                mdTrainDateEnd = oDP.Date(lTrainBy + lNumber)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Trains matrices for one symbol, but only in local (non-Global) mode, only when retraining is
    ''' on, and only when the symbol has no trained matrix yet. Futures are looked up by their
    ''' Commodity string, so all contracts of one commodity share one matrix.
    ''' </summary>
    Private Sub TrainPerSymbol(ByVal oSymbol As INSSymbol)
        If Not mbRetrain Then Exit Sub
        If Not goSecurity.AuthorizedARM4(oSymbol.SymbolType) Then Exit Sub

        'Train per symbol if local and not trained before:
        If Not moLongMatrix.Global Then
            Dim sSymbol As String
            Dim oConn As CADOConnection
            Dim bIsTrainedSymbol As Boolean
            Dim oIni As CIni
            Dim oFrmRun As frmMatrixRun

            sSymbol = oSymbol.Symbol
            If oSymbol.SymbolType = enuSymbolType.enuSymbolTypeFuture Then sSymbol = oSymbol.GetString("Commodity")

            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                                    "Jet OLEDB:Engine Type=5;" & _
                                    "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                    "Jet OLEDB:Create System Database=False;" & _
                                    "Jet OLEDB:Database Locking Mode=1;" & _
                                    "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                    "Jet OLEDB:Encrypt Database=False;" & _
                                    "Jet OLEDB:Global Bulk Transactions=1;" & _
                                    "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                    "Jet OLEDB:Registry Path=;" & _
                                    "Jet OLEDB:SFP=False;" & _
                                    "Jet OLEDB:System database=;" & _
                                    "Extended Properties=;" & _
                                    "Mode=Share Deny None;" & _
                                    "Persist Security Info=False;" & _
                                    "Data Source=" & msStrategyPath)
            oConn.Open()
            bIsTrainedSymbol = moLongMatrix.IsTrainedSymbol(oConn, msUniqueID, sSymbol)
            oConn.Close()
            oConn.Dispose()

            If Not bIsTrainedSymbol Then
                oIni = New CIni(msStrategyPath, msUniqueID)
                ' Refreshes both matrices' input counts and settings before the run.
                InitMatrices(msStrategyPath, oIni)
                oFrmRun = New frmMatrixRun
                oFrmRun.Show()
                oFrmRun.Run(msUniqueID, sSymbol, moLongMatrix, moShortMatrix, _
                    GetInputTypes(mcolInputs, True), GetInputTypes(mcolInputs, False), Not mbLogScore)
                oFrmRun.Dispose()
                ' Saves the current window and sets both sample counts to 0 after each symbol is
                ' trained.
                oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
                oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)
                oIni.SaveData("Samples", "NumLong", 0)
                oIni.SaveData("Samples", "NumShort", 0)
                oIni.Dispose()
                oIni = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Global mode trains one matrix pair from all collected data, so Run gets Nothing instead of a
    ''' symbol. PerformFinalTasks then runs in both modes, as long as retraining is on and one
    ''' authorization is present.
    ''' </summary>
    Private Sub Train()
        Const sPROCEDURE As String = "Train"

        If Not mbRetrain Then Exit Sub
        If Not (goSecurity.AuthorizedARM4Funds() Or goSecurity.AuthorizedARM4Stocks() Or goSecurity.AuthorizedARM4Futures()) Then Exit Sub

        'Global training:
        If moLongMatrix.Global Then
            Dim oIni As CIni
            oIni = New CIni(msStrategyPath, msUniqueID)
            InitMatrices(msStrategyPath, oIni)
            oIni.Dispose()
            oIni = Nothing
            Dim oFrmRun As frmMatrixRun
            oFrmRun = New frmMatrixRun
            oFrmRun.Show()
            oFrmRun.Run(msUniqueID, Nothing, moLongMatrix, moShortMatrix, _
                    GetInputTypes(mcolInputs, True), GetInputTypes(mcolInputs, False), Not mbLogScore)
            oFrmRun.Dispose()
        End If

        PerformFinalTasks()
    End Sub

    ''' <summary>
    ''' If either trained matrix now exists, it counts the samples, clears mbRetrain, saves the
    ''' window and counts, and loads the trained matrices. In every case it then drops empty data
    ''' tables and compacts the database, after all connections opened here are closed.
    ''' </summary>
    Private Sub PerformFinalTasks()
        Dim bLongExists As Boolean
        Dim bShortExists As Boolean
        Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                                "Jet OLEDB:Engine Type=5;" & _
                                "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                "Jet OLEDB:Create System Database=False;" & _
                                "Jet OLEDB:Database Locking Mode=1;" & _
                                "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                "Jet OLEDB:Encrypt Database=False;" & _
                                "Jet OLEDB:Global Bulk Transactions=1;" & _
                                "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                "Jet OLEDB:Registry Path=;" & _
                                "Jet OLEDB:SFP=False;" & _
                                "Jet OLEDB:System database=;" & _
                                "Extended Properties=;" & _
                                "Mode=Share Deny None;" & _
                                "Persist Security Info=False;" & _
                                "Data Source=" & msStrategyPath)

        oConn.Open()
        Call moLongMatrix.CheckMatrixExistance(oConn, msUniqueID, bLongExists, bShortExists)
        oConn.Close()
        oConn.Dispose()

        Dim oIni As New CIni(msStrategyPath, msUniqueID)
        If bLongExists Or bShortExists Then
            'Initialize necessary variables:
            InitMatrices(msStrategyPath, oIni)
            If bLongExists Then CountSamples(True, mnLongSamples)
            If bShortExists Then CountSamples(False, mnShortSamples)

            ' Later non-analyze passes therefore exit in Analyze unless Collect is set.
            mbRetrain = False
            'Stores the training date period globally (for each trained matrix):
            oIni.SaveData("Train", "Value", mbRetrain)
            oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
            oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)
            oIni.SaveData("Samples", "NumLong", mnLongSamples)
            oIni.SaveData("Samples", "NumShort", mnShortSamples)
            'Matrices are trained: we need to initialize grids and networks:
            InitializeNetworksFromDB(oIni)
        End If
        oIni.Dispose()
        oIni = Nothing

        'Remove any empty data tables
        Call RemoveEmptyTables()

        Call VelnoMex.modDBUtils.DBCompact(msStrategyPath)
    End Sub

    ''' <summary>
    ''' Sizes the target and bar arrays up to the last record and fills each record in the range.
    ''' Records before nStartRec keep 0.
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
        Dim nIndex As Integer
        Dim nBarsInTrade() As Integer

        ReDim nBarsInTrade(oDP.NumRec - 1)
        ReDim anBarsInTrade(nStartRec + nNumRec - 1)
        ReDim afTarget(nStartRec + nNumRec - 1)

        For nIndex = nStartRec To nStartRec + nNumRec - 1
            Call CalculateTargetPerRecord(bLong, oDP, oSymbol, nIndex, anBarsInTrade, afTarget, tSettings, oResult, anLongScore, anShortScore)
        Next nIndex
    End Sub

    ''' <summary>
    ''' Sets the target for one record. When GetTargetOrders cannot build an order, the target is
    ''' NaN and FormatData drops that record. Otherwise nLastDataRec is stored as the trade length
    ''' in bars, which FormatData adds to the record to find the exit record.
    ''' </summary>
    Private Sub CalculateTargetPerRecord(ByVal bLong As Boolean, ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal nRec As Integer, ByRef anBarsInTrade() As Integer, ByRef afTarget() As Single, ByVal tSettings As TypeAnalyzeSettings, ByVal oResult As CVotingResultBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short)
        Dim nLastDataRec As Integer
        Dim oOrder As COrderStrategy

        If GetTargetOrders(bLong, nRec, oDP, oSymbol, mbTradePlan, moTradePlans, _
                            moStops, tSettings, oResult, anLongScore, anShortScore, _
                msUniqueID, System.IO.Path.GetFileNameWithoutExtension(msStrategyPath), nLastDataRec, oOrder) = False Then
            afTarget(nRec) = System.Single.NaN
            Exit Sub
        End If

        anBarsInTrade(nRec) = nLastDataRec

        ' The target type picks the measure. A type with no matching Case leaves the target at the
        ' 0 set by ReDim.
        Select Case mnTargetType
            Case enuTargetType.enuProfit
                'Raw PNL (not %)
                afTarget(nRec) = oOrder.fProfitPctGross
            Case enuTargetType.enuAPR
                'Average Gain Percent:
                afTarget(nRec) = oOrder.fAPR
            Case enuTargetType.enuAPR
                afTarget(nRec) = IIf(oOrder.fProfitPctGross > 0, 1, 0)
            Case enuTargetType.enuSignalToNoise
                afTarget(nRec) = SignalToNoiseRatio(bLong, nRec, nLastDataRec, oDP)
            Case enuTargetType.enuExcursion
                afTarget(nRec) = Excursion(bLong, nRec, nLastDataRec, oOrder.fProfitPctGross, oDP)
            Case enuTargetType.enuWildersRisk
                afTarget(nRec) = WildersRisk(bLong, nRec, nLastDataRec, oDP)
            Case enuTargetType.enuOmniLanguageFormula
                afTarget(nRec) = VBATarget(bLong, nRec, nLastDataRec, oDP, msVBARootName)
        End Select
    End Sub

    ''' <summary>
    ''' Fills one side's score (anScore) and raw prediction (afPrediction) for each record in the
    ''' range. A record scores 0 when no matrix or grid is found or an input is not finite.
    ''' Otherwise the rescaled output gives the score: NaN becomes 0, and without target cutoff the
    ''' value is clamped to 0..100 before it is stored as Short. Example: 57.6 gives 58, 112.4 gives
    ''' 100 and -3 gives 0.
    ''' </summary>
    Private Sub AssignScore(ByVal bLong As Boolean, _
                            ByVal oDP As INSDP, _
                            ByVal nStartRec As Integer, _
                            ByVal nNumRec As Integer, _
                            ByVal anVotedSig As System.Array, _
                            ByVal anVotedRec As System.Array, _
                            ByRef anScore() As Short, _
                            ByRef afPrediction() As Single, _
                            ByVal afData(,) As Single, _
                            ByVal abData(,) As Boolean, _
                            ByVal oSymbol As INSSymbol, _
                            ByRef oSignals As INSVotingSignals, _
                            ByVal tSettings As TypeAnalyzeSettings)
        Dim fScore As Single
        Dim nRecScore As Integer
        Dim anTypes() As Integer
        Dim nInputs As Integer
        Dim bAllRecs As Boolean
        Dim fOutputScore As Single
        Dim afInputs() As Single
        Dim abInputs() As Boolean
        Dim oFuzzyLogic As CMatrix
        Dim fTarget() As Single
        Dim fRecTarget() As Single    'the target per record

        nInputs = CountInputs(mcolInputs, bLong)
        ReDim afInputs(nInputs - 1)
        ReDim abInputs(nInputs - 1)
        anTypes = GetSignalTypes(mcolInputs)

        bAllRecs = True
        If Not (oSignals Is Nothing) Then bAllRecs = (oSignals.NumChildSignals <= 0)

        ReDim afPrediction(nStartRec + nNumRec - 1)
        ReDim anScore(nStartRec + nNumRec - 1)

        'We need to calculate actual score and save all actual targets in afFuzzyTargt and afActualScore
        If mbLogScore Then
            ' Called only for logging. It fills fTarget with actual scores and fRecTarget with
            ' actual target values, indexed by record, which match LogScore's Actual Score and
            ' Actual Target columns.
            CalculateActualScore(oDP, nStartRec + nNumRec - 1, oSymbol, tSettings, Nothing, bLong, anScore, fRecTarget, fTarget)
        End If

        ' Looked up once for the whole range. It is Nothing in local mode when the symbol has no
        ' trained matrix.
        oFuzzyLogic = LoadLocalMatrix(bLong, oSymbol)

        For nRecScore = nStartRec To nStartRec + nNumRec - 1
            fScore = 0

            If Not oFuzzyLogic Is Nothing AndAlso oFuzzyLogic.CheckGridExistance() Then
                anScore(nRecScore) = 0
                If PerformRescale(oFuzzyLogic, afData, abData, bLong, nRecScore, afInputs, abInputs) Then
                    afPrediction(nRecScore) = oFuzzyLogic.RunFuzzyLogic(afInputs, abInputs)
                    fOutputScore = oFuzzyLogic.RescaleScore(afPrediction(nRecScore))
                    If Single.IsNaN(fOutputScore) Then
                        fOutputScore = 0
                    ElseIf Not mbTargetCutoff Then
                        fOutputScore = Max(0, Min(100, fOutputScore))
                    End If
                    fScore = fOutputScore
                End If
            End If
            anScore(nRecScore) = fScore

            If mbLogScore Then
                ' Logs the record's score, raw prediction, actual score, actual target and whether
                ' the record was voted.
                Call LogScore(bLong, oDP, nRecScore, fOutputScore, afPrediction(nRecScore), fTarget(nRecScore), fRecTarget(nRecScore), IsVotedRec(nRecScore, anVotedSig, anVotedRec, bLong))
            End If
        Next nRecScore
    End Sub

    ''' <summary>
    ''' Copies one record's inputs for a side into the packed arrays afInputs and abInputs. Inputs
    ''' marked Both or matching the side are kept, in input order. Row 0 of afData is the target, so
    ''' input n is read from row n. Example: types Both, Short, Long with bLong give afInputs(0)
    ''' from row 1 and afInputs(1) from row 3. It returns False at the first infinite or NaN value.
    ''' </summary>
    Private Function PerformRescale(ByVal oFL As CMatrix, _
                                    ByVal afData(,) As Single, _
                                    ByVal abData(,) As Boolean, _
                                    ByVal bLong As Boolean, _
                                    ByVal nRec As Integer, _
                                    ByRef afInputs() As Single, _
                                    ByRef abInputs() As Boolean) As Boolean
        Dim nInput As Integer
        Dim nIndex As Integer
        Dim anTypes() As Integer

        anTypes = GetSignalTypes(mcolInputs)
        PerformRescale = True
        nIndex = 0
        For nInput = 1 To mcolInputs.Count
            If anTypes(nInput) = modAITypes.enuAISignalType.enuBoth Or CBool(IIf(bLong, anTypes(nInput) = modAITypes.enuAISignalType.enuLong, anTypes(nInput) = modAITypes.enuAISignalType.enuShort)) Then
                afInputs(nIndex) = afData(nInput, nRec)
                If Not (Single.IsNegativeInfinity(afInputs(nIndex)) OrElse Single.IsPositiveInfinity(afInputs(nIndex)) OrElse Single.IsNaN(afInputs(nIndex))) Then
                    abInputs(nIndex) = abData(nInput, nRec)
                    nIndex = nIndex + 1
                Else
                    Return False
                End If
            End If
        Next nInput
    End Function

    ''' <summary>
    ''' Appends one comma-separated line to "&lt;strategy&gt;_&lt;id&gt;-L.txt" or "-S.txt" in the
    ''' strategy's folder. The header is written only when the file did not exist.
    ''' FileShare.ReadWrite lets other readers keep the file open, and values are formatted with the
    ''' current culture.
    ''' </summary>
    Private Sub LogScore(ByVal bLong As Boolean, ByVal oDP As INSDP, ByVal nRec As Integer, _
                            ByVal fNNScore As Single, ByVal fNNTarget As Single, ByVal fActualScore As Single, _
                            ByVal fActualTarget As Single, ByVal bIsVotedRec As Boolean)
        Dim sFile As String
        Dim bFirstTimeOpened As Boolean
        Dim oSW As StreamWriter
        Dim sHeader As String
        Dim sText As String

        'Create data string:
        sFile = IO.Path.GetDirectoryName(msStrategyPath) _
                                & "\" _
                                & IO.Path.GetFileNameWithoutExtension(msStrategyPath) _
                                & "_" & msUniqueID & IIf(bLong, "-L.txt", "-S.txt")
        sHeader = "Symbol, Date, NN Score, NN Target, Actual Score, Actual Target, Voted Rec"

        bFirstTimeOpened = False
        If Not FileExists(sFile) Then
            bFirstTimeOpened = True
        End If

        oSW = New StreamWriter(New FileStream(sFile, FileMode.Append, FileAccess.Write, FileShare.ReadWrite))
        sText = oDP.Symbol _
                & ", " & oDP.ArrDate(nRec) _
                & ", " & fNNScore _
                & ", " & fNNTarget _
                & ", " & fActualScore _
                & ", " & fActualTarget _
                & ", " & CSng(bIsVotedRec)
        'Save results:
        oSW.AutoFlush = True
        If bFirstTimeOpened Then
            oSW.WriteLine(sHeader)
        End If
        oSW.WriteLine(sText)
        oSW.Close()
    End Sub

    ''' <summary>
    ''' Global mode returns the block's long or short matrix. Local mode returns the matrix of the
    ''' first matMatrix entry whose Symbol equals the symbol, using Commodity for futures. It
    ''' returns Nothing when matMatrix is empty or no entry matches.
    ''' </summary>
    Private Function LoadLocalMatrix(ByVal bLong As Boolean, ByVal oSymbol As INSSymbol) As CMatrix
        Dim sSymbol As String

        If moLongMatrix.Global Then
            'Global: one matrix for all symbols
            If bLong Then
                LoadLocalMatrix = moLongMatrix
            Else
                LoadLocalMatrix = moShortMatrix
            End If
        Else
            If matMatrix Is Nothing Then Exit Function

            'Local: There is one matrix per symbol. Look for appropriate matrix.
            Dim nLocIndex As Integer
            Dim bEqual As Boolean

            For nLocIndex = 0 To matMatrix.Length - 1
                bEqual = True
                'Symbol (that means for each symbol, matrices are trained on local DBs):
                If bEqual And Not moLongMatrix.Global Then
                    sSymbol = oSymbol.Symbol
                    If oSymbol.SymbolType = enuSymbolType.enuSymbolTypeFuture Then sSymbol = oSymbol.GetString("Commodity")
                    bEqual = bEqual And (sSymbol = matMatrix(nLocIndex).Symbol)
                End If
                'If matrix was found:
                If bEqual Then
                    If bLong Then
                        LoadLocalMatrix = matMatrix(nLocIndex).LongMatrix
                    Else
                        LoadLocalMatrix = matMatrix(nLocIndex).ShortMatrix
                    End If
                    Return LoadLocalMatrix
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Packs the usable samples of one side for storage. Row 0 holds the target and rows 1..n the
    ''' side's inputs, and each column is one sample. With upstream signals, only voted records
    ''' count. A record whose trade ends outside the range is skipped. A record with a non-finite
    ''' target or input is still written, but nTrades does not grow, so the next record overwrites
    ''' that column. It returns False when no sample remains.
    ''' </summary>
    Private Function FormatData(ByVal bLong As Boolean, _
                                ByVal oDP As INSDP, _
                                ByVal oSymbol As INSSymbol, _
                                ByVal nStartRec As Integer, _
                               ByVal nNumRec As Integer, _
                               ByVal anVotedSig As System.Array, _
                               ByVal anVotedRec As System.Array, _
                               ByVal afData(,) As Single, _
                               ByVal abData(,) As Boolean, _
                               ByVal afTarget() As Single, _
                               ByVal anBarsInTrade() As Integer, _
                               ByRef afFormatData(,) As Single, _
                               ByRef abFormatData(,) As Boolean, _
                               ByRef asInfo(,) As String) As Boolean

        Dim bBadRecord As Boolean
        Dim nInputIN As Integer
        Dim nInputOUT As Integer
        Dim nRec As Integer
        Dim nTrades As Integer
        Dim tInput As TypeInput

        ' anVotedSig is Nothing when there are no upstream signals, and then every record in the
        ' range is a candidate.
        Dim bAllRecs As Boolean = anVotedSig Is Nothing
        Dim nTypes As Integer = mcolInputs.Count
        Dim nNumInputs As Integer = CountInputs(mcolInputs, bLong)
        ' One spare column is allocated; the final ReDim Preserve trims the arrays to the samples
        ' kept.
        ReDim afFormatData(nNumInputs, nStartRec + nNumRec)   'note: upper boundary is sample number, not record number
        ReDim abFormatData(nNumInputs, nStartRec + nNumRec)

        ReDim asInfo(2, nStartRec + nNumRec)
        Dim sSymbol As String = oSymbol.Symbol
        If oSymbol.SymbolType = enuSymbolType.enuSymbolTypeFuture Then sSymbol = oSymbol.GetString("Commodity")
        For nRec = nStartRec To nStartRec + nNumRec - 1
            If bAllRecs OrElse IsVotedRec(nRec, anVotedSig, anVotedRec, bLong) Then
                ' Example: nStartRec 100, nNumRec 50 and record 140 with a 12-bar trade gives 152,
                ' which is not below 150, so the record is skipped.
                If nRec + anBarsInTrade(nRec) < nStartRec + nNumRec Then
                    ' Single.MinValue is the most negative finite value, so the <= and >= tests
                    ' also catch negative and positive infinity.
                    bBadRecord = (Single.IsNaN(afTarget(nRec)) Or afTarget(nRec) <= Single.MinValue Or afTarget(nRec) >= Single.MaxValue)
                    ' The target is also stored in row 0 of the caller's afData.
                    afData(0, nRec) = afTarget(nRec)
                    afFormatData(0, nTrades) = afData(0, nRec)                    'target is afData[0,]
                    nInputOUT = 0
                    For nInputIN = 1 To nTypes
                        tInput = mcolInputs(nInputIN)
                        ' Same selection as PerformRescale: inputs of the opposite side are
                        ' dropped, and Both or own-side inputs are kept in order.
                        If tInput.nSignal <> IIf(bLong, modAITypes.enuAISignalType.enuShort, modAITypes.enuAISignalType.enuLong) Then
                            nInputOUT = nInputOUT + 1
                            afFormatData(nInputOUT, nTrades) = afData(nInputIN, nRec)
                            abFormatData(nInputOUT, nTrades) = abData(nInputIN, nRec)
                            If afData(nInputIN, nRec) <= Single.MinValue Or afData(nInputIN, nRec) >= Single.MaxValue Or Single.IsNaN(afData(nInputIN, nRec)) Then
                                bBadRecord = True
                            End If
                        End If
                    Next nInputIN
                    asInfo(0, nTrades) = sSymbol
                    ' Dates are formatted the US way because SaveDataToTable writes them into SQL
                    ' text.
                    asInfo(1, nTrades) = DateFormatToUS(oDP.Date(nRec))
                    asInfo(2, nTrades) = DateFormatToUS(oDP.Date(nRec + anBarsInTrade(nRec)))
                    If Not bBadRecord Then
                        nTrades = nTrades + 1
                    End If
                End If
            End If
        Next

        If nTrades = 0 Then
            Return False
        End If

        ' ReDim Preserve may change only the last dimension, which is why samples run along the
        ' second index.
        ReDim Preserve afFormatData(nNumInputs, nTrades - 1)
        ReDim Preserve abFormatData(nNumInputs, nTrades - 1)
        ReDim Preserve asInfo(2, nTrades - 1)

        Return True
    End Function

    ''' <summary>
    ''' Inserts one row per sample into this side's data table. Rec numbers continue from the stored
    ''' sample count: with mnLongSamples 250, samples 0..2 get Rec 251, 252 and 253. UBound of
    ''' dimension 1 is the input count, because row 0 is the target. The column list must match
    ''' CreateDataTable.
    ''' </summary>
    Private Sub SaveDataToTable(ByVal bLong As Boolean, ByVal afData(,) As Single, ByVal abData(,) As Boolean, ByVal asInfo(,) As String)
        Dim nOldRecords As Integer
        Dim nInputNumber As Integer
        Dim nLastInput As Integer
        Dim nLastRec As Integer
        Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                                "Jet OLEDB:Engine Type=5;" & _
                                "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                "Jet OLEDB:Create System Database=False;" & _
                                "Jet OLEDB:Database Locking Mode=1;" & _
                                "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                "Jet OLEDB:Encrypt Database=False;" & _
                                "Jet OLEDB:Global Bulk Transactions=1;" & _
                                "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                "Jet OLEDB:Registry Path=;" & _
                                "Jet OLEDB:SFP=False;" & _
                                "Jet OLEDB:System database=;" & _
                                "Extended Properties=;" & _
                                "Mode=Share Deny None;" & _
                                "Persist Security Info=False;" & _
                                "Data Source=" & msStrategyPath)

        'Create a record in database:

        Dim sSQL As String = ""
        Dim sSQLRec As String
        Dim sTable As String
        Dim nRec As Integer

        nOldRecords = IIf(bLong, mnLongSamples, mnShortSamples)
        sTable = msUniqueID & IIf(bLong, "_Data-L", "_Data-S")

        sSQL = "INSERT INTO [" & sTable & "]"
        nLastInput = UBound(afData, 1)
        nLastRec = UBound(afData, 2)
        sSQL = sSQL & " ([Rec], [Symbol], [Date], [TargetDate], [Target]"
        For nInputNumber = 1 To nLastInput
            sSQL = sSQL & ", [Input" & nInputNumber & "]"
        Next nInputNumber
        For nInputNumber = 1 To nLastInput
            sSQL = sSQL & ", [Condition" & nInputNumber & "]"
        Next nInputNumber
        sSQL = sSQL & ", [Use]"
        ' Rec is written inside quotes, like the text columns that follow it.
        sSQL = sSQL & ") VALUES ('"
        oConn.Open()
        'Create lines for each record:
        For nRec = 0 To nLastRec
            'Symbol and Date first:
            sSQLRec = sSQL & (nOldRecords + nRec + 1) _
                    & "', '" & SQLFixup(asInfo(0, nRec)) _
                    & "', '" & SQLFixup(asInfo(1, nRec)) _
                    & "', '" & SQLFixup(asInfo(2, nRec)) _
                    & "'"
            'Data:
            For nInputNumber = 0 To nLastInput
                ' The loop starts at 0, so the target goes into the Target column before
                ' Input1..n.
                sSQLRec = sSQLRec & ", " & NumericToUS(afData(nInputNumber, nRec))
            Next nInputNumber
            For nInputNumber = 1 To nLastInput
                ' Concatenating a Boolean writes the text True or False into the SQL statement.
                sSQLRec = sSQLRec & ", " & abData(nInputNumber, nRec)
            Next nInputNumber

            'Insert use flag, excluding NN settings:
            sSQLRec = sSQLRec & ", " & "False"

            sSQLRec = sSQLRec & ")"

            Call oConn.ExecuteNonQuery(sSQLRec)
        Next nRec
        oConn.Close()

        oConn.Dispose()
        oConn = Nothing

    End Sub

    ''' <summary>
    ''' Scores both sides and turns the scores into signals. When upstream orders exist, each order
    ''' that FilterByOrder keeps adds its entry and exit signals and records its entry score as
    ''' nADV. Otherwise the cutoffs are applied per record. When oProbe is given, scoring stops at
    ''' the probed record and the probe result is returned through ByRef parameters. The signals are
    ''' published through SetVoteLine, and SetOrders when orders were kept.
    ''' </summary>
    Private Sub Score(ByVal oDP As CNSDPBase, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal tSettings As TypeAnalyzeSettings, ByVal oSignals As INSVotingSignals, ByVal nPeriodicity As enuPeriodicity, ByVal oSymbol As INSSymbol, ByRef nSignalProbe As enuSignals, ByRef nScoreProbe As Integer, ByRef fPrediction As Single, ByRef oProbe As CAIProbe, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Const sPROCEDURE As String = "Score"

        Dim abSignals(,) As Boolean
        Dim afSignals(,) As Single
        Dim afFuzzyTargetLong() As Single
        Dim afFuzzyTargetShort() As Single
        Dim bAllRecs As Boolean
        Dim bLong As Boolean
        Dim bVoteLong As Boolean
        Dim bVoteShort As Boolean
        Dim bRunLong As Boolean
        Dim bRunShort As Boolean
        Dim anVotedSig() As Integer
        Dim anVotedRec() As Integer
        Dim nNumSignals As Integer
        Dim nCleared As Integer
        Dim nRec As Integer
        Dim anSignals() As Integer
        Dim anSigRec() As Integer
        Dim aoOrders() As COrderStrategy
        Dim aoOrdersCleared() As COrderStrategy
        Dim oOrder As COrderStrategy
        Dim sNativeStack As String = String.Empty
        Dim oProbeLong As CAIProbe
        Dim oProbeShort As CAIProbe

        ReDim anScoreLong(nStartRec + nNumRec - 1)
        ReDim anScoreShort(nStartRec + nNumRec - 1)
        'Fuzzy targets are output targets
        ReDim afFuzzyTargetLong(nStartRec + nNumRec - 1)
        ReDim afFuzzyTargetShort(nStartRec + nNumRec - 1)

        ' Without authorization for the symbol type, an empty vote line is published and the
        ' scores stay 0.
        If Not goSecurity.AuthorizedARM4(oDP.SymbolType) Then
            If (Not (oSignals Is Nothing)) Then
                Call oSignals.SetVoteLine(nPeriodicity, oDP.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
            End If
            Exit Sub
        End If
        If oSignals Is Nothing Then
            bAllRecs = True
        Else
            bAllRecs = (oSignals.NumChildSignals <= 0)
            Call oSignals.VotedSignals(nPeriodicity, oDP.Compression, anVotedSig, anVotedRec, Nothing, Nothing)
            Call oSignals.GetOrders(nPeriodicity, oDP.Compression, aoOrders)
        End If

        bRunLong = Not (moLongMatrix.TrainFor = CMatrix.enuTrainFor.enuShort)
        bRunShort = Not (moLongMatrix.TrainFor = CMatrix.enuTrainFor.enuLong)

        ' With child signals but no voted records, there is nothing to filter. The method returns
        ' without setting a vote line.
        If Not bAllRecs And anVotedRec Is Nothing Then Exit Sub

        'Check for probe:
        If Not (oProbe Is Nothing) Then
            ' Separate probes collect the long and short input details. The one for the voted side
            ' replaces oProbe at the end.
            oProbeLong = New CAIProbe
            oProbeLong.Rec = oProbe.Rec

            oProbeShort = New CAIProbe
            oProbeShort.Rec = oProbe.Rec
        End If

        'Get data:
        Call UploadData(mcolInputs, oDP, nStartRec, nNumRec, msVBARootName & "Input", afSignals, abSignals, _
                        modAITypes.enuAIType.enuFuzzyLogic, False, mcolTimeframes, oProbeLong, oProbeShort)

        'Long:
        If bRunLong And Not afSignals Is Nothing Then
            Call AssignScore(True, oDP, nStartRec, nNumRec, anVotedSig, anVotedRec, anScoreLong, afFuzzyTargetLong, afSignals, abSignals, oSymbol, oSignals, tSettings)
        End If

        'Short:
        If bRunShort And Not afSignals Is Nothing Then
            Call AssignScore(False, oDP, nStartRec, nNumRec, anVotedSig, anVotedRec, anScoreShort, afFuzzyTargetShort, afSignals, abSignals, oSymbol, oSignals, tSettings)
        End If

        If aoOrders IsNot Nothing Then
            For Each oOrder In aoOrders
                If FilterByOrder(oOrder, afFuzzyTargetLong, anScoreLong, afFuzzyTargetShort, anScoreShort, mbTargetCutoff, mfLongCutOff, mfShortCutoff) Then
                    Call AddSignal(oOrder.nSigEntryRec, oOrder.bLong, anSignals, anSigRec, nNumSignals)
                    Call AddSignalFromOrder(anVotedRec, anVotedSig, oOrder.nEntryRec, oOrder.nEntryExecution, anSignals, anSigRec, nNumSignals)
                    Call AddSignalFromOrder(anVotedRec, anVotedSig, oOrder.nSigExitRec, oOrder.nExitExecution, anSignals, anSigRec, nNumSignals)
                    If oOrder.nSigExitRec <> oOrder.nExitRec Then
                        Call AddSignalFromOrder(anVotedRec, anVotedSig, oOrder.nExitRec, oOrder.nExitExecution, anSignals, anSigRec, nNumSignals)
                    End If
                    ReDim Preserve aoOrdersCleared(nCleared)
                    aoOrdersCleared(nCleared) = oOrder
                    If oOrder.bLong Then
                        ' The kept order is tagged with its side's score at the entry signal
                        ' record.
                        aoOrdersCleared(nCleared).nADV = anScoreLong(oOrder.nSigEntryRec)
                    Else
                        aoOrdersCleared(nCleared).nADV = anScoreShort(oOrder.nSigEntryRec)
                    End If
                    nCleared = nCleared + 1
                    ' Once the probed record's order is found, the loop ends and later orders are
                    ' not added.
                    If Not (oProbe Is Nothing) Then
                        If oProbe.Rec = oOrder.nSigEntryRec Then
                            bLong = oOrder.bLong
                            Exit For
                        End If
                    End If
                End If
            Next oOrder
        Else
            ' Without orders: in all-records mode a record votes long when the long score passes
            ' and the short one fails or is no higher; it votes short when only the short score
            ' passes or is higher. Example with both cutoffs at 60: long 70 and short 65 give
            ' long, long 50 and short 65 give short, and 70 and 70 give long.
            For nRec = nStartRec To nStartRec + nNumRec - 1
                If bAllRecs Then
                    'Submit new signals on specified threshold:
                    If bRunLong AndAlso _
                        CSng(IIf(mbTargetCutoff, afFuzzyTargetLong(nRec), anScoreLong(nRec))) >= mfLongCutOff Then
                        bVoteLong = True
                    Else
                        bVoteLong = False
                    End If
                    If bRunShort AndAlso _
                        CSng(IIf(mbTargetCutoff, afFuzzyTargetShort(nRec), anScoreShort(nRec))) >= mfShortCutoff Then
                        bVoteShort = True
                    Else
                        bVoteShort = False
                    End If

                    If bVoteLong Then
                        If Not bVoteShort OrElse CBool(IIf(mbTargetCutoff, (afFuzzyTargetLong(nRec) >= afFuzzyTargetShort(nRec)), (anScoreLong(nRec) >= anScoreShort(nRec)))) Then
                            Call AddSignal(nRec, True, anSignals, anSigRec, nNumSignals)
                            If Not (oProbe Is Nothing) Then
                                If oProbe.Rec = nRec Then
                                    bLong = True
                                    Exit For
                                End If
                            End If
                            ' Skips the short test, so one record produces at most one signal.
                            Continue For
                        End If
                    End If
                    If bVoteShort Then
                        Call AddSignal(nRec, False, anSignals, anSigRec, nNumSignals)
                        If Not (oProbe Is Nothing) Then
                            If oProbe.Rec = nRec Then
                                Exit For
                            End If
                        End If
                    End If

                Else
                    ' Filter mode tests only the side each voted record was voted on. A record
                    ' voted long is never tested for short, because of the ElseIf.
                    If IsVotedRec(nRec, anVotedSig, anVotedRec, True) Then
                        If bRunLong AndAlso _
                                CSng(IIf(mbTargetCutoff, afFuzzyTargetLong(nRec), anScoreLong(nRec))) >= _
                                                            mfLongCutOff Then
                            Call AddSignal(nRec, True, anSignals, anSigRec, nNumSignals)
                            If Not (oProbe Is Nothing) Then
                                If oProbe.Rec = nRec Then
                                    bLong = True
                                    Exit For
                                End If
                            End If
                        End If
                    ElseIf IsVotedRec(nRec, anVotedSig, anVotedRec, False) Then
                        If bRunShort AndAlso _
                                CSng(IIf(mbTargetCutoff, afFuzzyTargetShort(nRec), anScoreShort(nRec))) >= _
                                                            mfShortCutoff Then
                            Call AddSignal(nRec, False, anSignals, anSigRec, nNumSignals)
                            If Not (oProbe Is Nothing) Then
                                If oProbe.Rec = nRec Then
                                    Exit For
                                End If
                            End If
                        End If
                    End If
                End If
            Next nRec
        End If

        ' Without signals (the Analyze cache path), the method's only result is the score arrays.
        If oSignals Is Nothing Then Exit Sub

        If anSigRec Is Nothing Then
            Call oSignals.SetVoteLine(nPeriodicity, oDP.Compression, oDP.NumRec, 0, Nothing, Nothing, Nothing, Nothing)
        Else
            Call oSignals.SetVoteLine(nPeriodicity, oDP.Compression, oDP.NumRec, anSigRec.Length, anSignals, anSigRec, anScoreLong, anScoreShort)
            If Not aoOrdersCleared Is Nothing Then
                Call oSignals.SetOrders(nPeriodicity, oDP.Compression, aoOrdersCleared.Length, aoOrdersCleared)
            End If
            If Not (oProbe Is Nothing) Then
                ' The probe result is filled only when the probed record received a signal on side
                ' bLong.
                If IsVotedRec(oProbe.Rec, anSignals, anSigRec, bLong) Then
                    oProbe.LongSig = bLong
                    nSignalProbe = IIf(oProbe.LongSig, enuSignals.enuSignalsLong, enuSignals.enuSignalsShort)
                    If bRunLong AndAlso oProbe.LongSig Then
                        oProbe = oProbeLong
                        fPrediction = afFuzzyTargetLong(oProbe.Rec)
                        ' GetValue returns an Object, which is converted to the Integer score.
                        nScoreProbe = anScoreLong.GetValue(oProbe.Rec)
                    ElseIf bRunShort Then
                        oProbe = oProbeShort
                        fPrediction = afFuzzyTargetShort(oProbe.Rec)
                        nScoreProbe = anScoreShort.GetValue(oProbe.Rec)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects training samples for one symbol over the period chosen by GetTrainingPeriod. It
    ''' reads the upstream votes and scores, then computes, packs and stores targets for each
    ''' enabled side. oSignals must not be Nothing, because VotedSignals is called on it directly.
    ''' When UploadData fails, nothing is stored.
    ''' </summary>
    Private Sub CollectData(ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal tSettings As TypeAnalyzeSettings, ByVal oSignals As INSVotingSignals, ByVal oResult As CVotingResultBase)
        Const sPROCEDURE As String = "CollectData"

        Dim bUploaded As Boolean
        Dim abSignals(,) As Boolean
        Dim afSignals(,) As Single
        Dim afTargetLong() As Single
        Dim afTargetShort() As Single
        Dim nBarsInTradeLong() As Integer
        Dim nBarsInTradeShort() As Integer
        Dim anVotedSig() As Integer
        Dim anVotedRec() As Integer
        Dim afSignalsLong(,) As Single
        Dim abSignalsLong(,) As Boolean
        Dim afSignalsShort(,) As Single
        Dim abSignalsShort(,) As Boolean
        Dim asInfoLong(,) As String
        Dim asInfoShort(,) As String
        Dim nTargetFor As Integer
        Dim nStart As Integer
        Dim nNum As Integer
        Dim anLongScore() As Short
        Dim anShortScore() As Short

        Call GetTrainingPeriod(False, Nothing, Nothing, moLongMatrix, oDP, lStartRec, lNumRec, tSettings, moLongMatrix.WarmUp, nStart, nNum)

        Call oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anVotedSig, anVotedRec, anLongScore, anShortScore)

        'Get data:
        bUploaded = UploadData(mcolInputs, oDP, nStart, nNum, msVBARootName & "Input", afSignals, abSignals, modAITypes.enuAIType.enuFuzzyLogic, False, mcolTimeframes, Nothing, Nothing)
        If bUploaded = False Then Exit Sub

        nTargetFor = moLongMatrix.TrainFor
        If nTargetFor <> enuTrainFor.enuShort Then
            Call CalculateTarget(True, oDP, oSymbol, nStart, nNum, afTargetLong, nBarsInTradeLong, tSettings, oResult, anLongScore, anShortScore)
            If FormatData(True, oDP, oSymbol, nStart, nNum, anVotedSig, anVotedRec, _
                            afSignals, abSignals, _
                            afTargetLong, nBarsInTradeLong, _
                            afSignalsLong, abSignalsLong, asInfoLong) Then
                Call SaveDataToTable(True, afSignalsLong, abSignalsLong, asInfoLong)
            End If
        End If

        If nTargetFor <> enuTrainFor.enuLong Then
            Call CalculateTarget(False, oDP, oSymbol, nStart, nNum, afTargetShort, nBarsInTradeShort, tSettings, oResult, anLongScore, anShortScore)
            If FormatData(False, oDP, oSymbol, nStart, nNum, anVotedSig, anVotedRec, _
                    afSignals, abSignals, _
                    afTargetShort, nBarsInTradeShort, _
                    afSignalsShort, abSignalsShort, asInfoShort) Then
                Call SaveDataToTable(False, afSignalsShort, abSignalsShort, asInfoShort)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Computes the actual outcome of every record from 0 to nEndRec for one side. The same score
    ''' array is passed as both the long and the short scores. A non-NaN target value is also
    ''' rescaled into an actual score; a NaN value leaves that record's score at 0.
    ''' </summary>
    Private Sub CalculateActualScore(ByVal oDP As INSDP, ByVal nEndRec As Integer, ByVal oSymbol As INSSymbol, ByVal tSettings As TypeAnalyzeSettings, _
                                     ByVal oResult As CVotingResultBase, ByVal bLong As Boolean, ByVal anScore() As Short, _
                                     ByRef afActualValue() As Single, ByRef afActualScore() As Single)
        Dim oFuzzyLogic As CMatrix
        Dim nRec As Integer
        Dim nBarsInTrade() As Integer

        ReDim nBarsInTrade(0 To nEndRec)
        ReDim afActualValue(0 To nEndRec)
        ReDim afActualScore(0 To nEndRec)
        ' Sets bOptimized before the stops are loaded again and the targets are computed.
        tSettings.bOptimized = True

        Dim oIni As CIni
        oIni = New CIni(msStrategyPath, msUniqueID)
        Call InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, True)
        oIni.Dispose()
        oIni = Nothing

        For nRec = 0 To nEndRec
            'fuzzy score doesn't need rescaling
            oFuzzyLogic = LoadLocalMatrix(bLong, oSymbol)
            If Not oFuzzyLogic Is Nothing Then
                Call CalculateTargetPerRecord(bLong, oDP, oSymbol, nRec, nBarsInTrade, afActualValue, tSettings, oResult, anScore, anScore)
                If Not Single.IsNaN(afActualValue(nRec)) Then
                    'Below, the target should NOT be rescaled for NN score
                    afActualScore(nRec) = oFuzzyLogic.RescaleScore(afActualValue(nRec))
                End If
            End If
        Next
    End Sub

    Public Sub DoAssistant(ByVal oDP As INSDP, ByVal oResult As CVotingResultBase)
        Const sPROCEDURE As String = "DoAssistant"
        Dim sNativeStack As String = String.Empty

        ' No body beyond the error handler, so a plain left click has no visible effect.
        Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

#End Region

#Region "DoProbe"
    ''' <summary>
    ''' Shows details of one record: scores all records with a probe set on nRec, marks which used
    ''' inputs are binary, computes the actual outcome up to nRec and opens the probe dialog for the
    ''' voted side. It stops with a message when no trained matrix exists, and silently when the
    ''' record got no signal.
    ''' </summary>
    Private Sub DoVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase)
        Dim anScoreLong() As Short
        Dim anScoreShort() As Short
        Dim afActualValue() As Single
        Dim afActualScore() As Single

        Dim anVotedSig() As Integer
        Dim anVotedRec() As Integer
        Dim bHaveAILong As Boolean
        Dim bHaveAIShort As Boolean

        Dim fPrediction As Single
        Dim tInput As TypeInput
        Dim oProbe As CAIProbe
        Dim oSettings As TypeAnalyzeSettings
        Dim nSignal As enuSignals
        Dim nScore As Integer
        Dim nInput As Integer
        Dim nInputs As Integer
        Dim sSymbol As String
        Dim sLongInfo As String
        Dim sShortInfo As String
        Dim f As frmBlockConsensusProbe

        ' A record outside 0..NumRec-1 means nothing was probed.
        If nRec > oDP.NumRec - 1 Or nRec < 0 Then Exit Sub      'Nothing may have been probed (mouse is pointing at, say, black space on the right

        Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                "Jet OLEDB:Engine Type=5;" & _
                "Jet OLEDB:Compact Without Replica Repair=False;" & _
                "Jet OLEDB:Create System Database=False;" & _
                "Jet OLEDB:Database Locking Mode=1;" & _
                "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                "Jet OLEDB:Encrypt Database=False;" & _
                "Jet OLEDB:Global Bulk Transactions=1;" & _
                "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                "Jet OLEDB:Registry Path=;" & _
                "Jet OLEDB:SFP=False;" & _
                "Jet OLEDB:System database=;" & _
                "Extended Properties=;" & _
                "Mode=Share Deny None;" & _
                "Persist Security Info=False;" & _
                "Data Source=" & msStrategyPath)
        oConn.Open()
        Call moLongMatrix.CheckMatrixExistance(oConn, msUniqueID, bHaveAILong, bHaveAIShort)
        oConn.Close()
        oConn.Dispose()

        If bHaveAILong = False And bHaveAIShort = False Then
            MsgBox(TL("No trained matrix!"), MsgBoxStyle.Exclamation, TL("Consensus Probe"))
            Exit Sub
        End If

        oProbe = New CAIProbe
        oProbe.Rec = nRec

        ' Returns the probed signal, score and prediction through ByRef parameters, and may
        ' replace oProbe with the side-specific probe.
        Call Score(oDP, 0, oDP.NumRec, oSettings, oSignals, oDP.Periodicity, oSymbol, nSignal, nScore, fPrediction, oProbe, anScoreLong, anScoreShort)

        oProbe.LongSig = IIf(nSignal = enuSignals.enuSignalsLong, True, False)
        ' No results means the record got no signal, so there is nothing to show.
        If oProbe.AIResults.Count = 0 Then     'probably did not vote
            Exit Sub
        End If

        nInputs = 0
        ' Walks the inputs in the order PerformRescale packs them for the voted side, so
        ' AIResults(n) lines up with the nth packed input.
        For nInput = 0 To mcolInputs.Count - 1
            tInput = mcolInputs.Item(nInput + 1)
            If (oProbe.LongSig And Not (tInput.nSignal = modAITypes.enuAISignalType.enuShort)) Or (Not oProbe.LongSig And Not (tInput.nSignal = modAITypes.enuAISignalType.enuLong)) Then
                'Input is valid:
                If tInput.nType = modAITypes.enuAIMeasurementType.enuBinary Then
                    oProbe.AIResults(nInputs).BoolOperator = True
                Else
                    oProbe.AIResults(nInputs).BoolOperator = False
                End If
                nInputs = nInputs + 1
            End If
        Next nInput

        Call oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anVotedSig, anVotedRec, anScoreLong, anScoreShort)

        'The signal time is always openTime even for filter signals
        'Because the target vote is always the start of a trade regardless
        'No need to worry about missing profit targets. The targets are restored from anVotedSig.
        If nSignal = enuSignals.enuSignalsLong Then
            ' Actual values are computed only up to the probed record.
            Call CalculateActualScore(oDP, nRec, oSymbol, oSettings, oResult, True, anScoreLong, afActualValue, afActualScore)

            If LoadLocalMatrix(True, oSymbol) Is Nothing Then
                MsgBox(TL("No trained matrix!"), MsgBoxStyle.Exclamation, TL("Consensus Probe"))
                Exit Sub
            Else
                Call moLongMatrix.GetNetworkInfo(msStrategyPath, msUniqueID, oDP.Symbol, sSymbol, sLongInfo)
                moLongMatrix.Path = msStrategyPath

                ' The actual score is converted to Integer for display.
                f = New frmBlockConsensusProbe(nSignal, nScore, mcolInputs, sSymbol, mnTargetType, moStopNBar, moStopNPP, oProbe, fPrediction, afActualValue(nRec), CInt(afActualScore(nRec)), moLongMatrix, msUniqueID)
            End If
        Else
            Call CalculateActualScore(oDP, nRec, oSymbol, oSettings, oResult, False, anScoreShort, afActualValue, afActualScore)

            If LoadLocalMatrix(False, oSymbol) Is Nothing Then
                MsgBox(TL("No trained matrix!"), MsgBoxStyle.Exclamation, TL("Consensus Probe"))
                Exit Sub
            Else
                Call moShortMatrix.GetNetworkInfo(msStrategyPath, msUniqueID, oDP.Symbol, sShortInfo, sSymbol)
                moShortMatrix.Path = msStrategyPath

                f = New frmBlockConsensusProbe(nSignal, nScore, mcolInputs, sSymbol, mnTargetType, moStopNBar, moStopNPP, oProbe, fPrediction, afActualValue(nRec), CInt(afActualScore(nRec)), moShortMatrix, msUniqueID)
            End If
        End If

        ' f was assigned on both paths that reach this line; the dialog is modal.
        Call f.ShowDialog()

    End Sub
#End Region

#Region "Neural Network Code"

    ''' <summary>
    ''' Upgrades the stored schema in steps. A version whose first four characters are not a year of
    ''' 2011 or later is converted and stamped "2011 R2I". The second test then sees that new value,
    ''' so an old file is also converted to "2011 R3G" in the same call. Example: "2006 R1" passes
    ''' through both steps, while "2011 R3G" passes through neither. A stored version shorter than
    ''' four characters makes Substring throw.
    ''' </summary>
    Private Sub CheckVersion(ByVal oIni As CIni, ByVal oConn As CADOConnection)
        Const sPROCEDURE As String = "CheckVersion"

        Call UpdateVersion(oIni)
        Dim sCurVersion As String = oIni.LoadData("General", "StrategyVersion", "")
        Dim sYear As String = sCurVersion.Substring(0, 4)

        'In versions before 2011 R2I, we need to convert:
        If Not (IsNumeric(sYear) AndAlso CInt(sYear) >= 2011) Then
            ConvertFrom2005R1to2011R2I(oConn)

            'Update tags:
            sCurVersion = "2011 R2I"
            oIni.SaveData("General", "StrategyVersion", sCurVersion)
        End If
        If String.Compare(sCurVersion, "2011 R2I", True) = 0 Then
            'Field "NumRec" rename field in strategy database:
            Call ConvertTo2011R3G(oConn, msUniqueID & INPUTS_TABLE)

            sCurVersion = "2011 R3G"
            oIni.SaveData("General", "StrategyVersion", sCurVersion)
        End If

    End Sub

    ''' <summary>
    ''' Adds a Median column set to 0 to each stats table that lacks one, for the long side and then
    ''' the short side. Tables are tried as 1, 2, 3 and so on until the first number that does not
    ''' exist. Example: tables 1 and 2 exist and 3 does not, so the loop stops at 3 and a table 4
    ''' would be left unchanged.
    ''' </summary>
    Private Sub ConvertFrom2005R1to2011R2I(ByVal oConn As CADOConnection)
        Dim bExists As Boolean
        Dim nInput As Integer
        Dim sTable As String

        'CONVERT tables:
        nInput = 0
        Do
            nInput = nInput + 1
            sTable = msUniqueID & "_Stats" & CStr(nInput) & "-L"
            bExists = oConn.TableExists(sTable)
            If bExists AndAlso Not oConn.FieldExists(sTable, "Median") Then
                oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Median] FLOAT NOT NULL")
                oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Median] = 0")
            End If
        Loop While bExists
        nInput = 0
        Do
            nInput = nInput + 1
            sTable = msUniqueID & "_Stats" & CStr(nInput) & "-S"
            bExists = oConn.TableExists(sTable)
            If bExists AndAlso Not oConn.FieldExists(sTable, "Median") Then
                oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Median] FLOAT NOT NULL")
                oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Median] = 0")
            End If
        Loop While bExists
    End Sub

#End Region

#Region "Consensus code"

    ''' <summary>
    ''' Checks the inputs table (nine fields, keyed by Number) and the parameter table (four fields,
    ''' keyed by Number and Parameter). And, not AndAlso, so every check runs. Any mismatch raises
    ''' error -1, which stops LoadSettings.
    ''' </summary>
    Private Sub ValidateTables(ByVal oConn As CADOConnection)
        Const sPROCEDURE As String = "ValidateTables"

        Dim bValid As Boolean
        bValid = oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Number", Data.OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Measurement", Data.OleDb.OleDbType.WChar, 255, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Condition", Data.OleDb.OleDbType.WChar, 255, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Symbol", Data.OleDb.OleDbType.WChar, 255, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Timeframe", Data.OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Dynamic", Data.OleDb.OleDbType.Boolean, 0, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Tolerance", Data.OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Signal", Data.OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Type", Data.OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bValid = bValid And oConn.PrimaryKeyCheck(msUniqueID & INPUTS_TABLE, "Number")
        bValid = bValid And oConn.NumFieldCheck(msUniqueID & INPUTS_TABLE, 9)

        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Number", Data.OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Parameter", Data.OleDb.OleDbType.Integer, 0, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "ParameterName", Data.OleDb.OleDbType.WChar, 255, True, False, Nothing)
        bValid = bValid And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Value", Data.OleDb.OleDbType.Single, 0, True, False, Nothing)
        bValid = bValid And oConn.PrimaryKeyCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Number", "Parameter")
        bValid = bValid And oConn.NumFieldCheck(msUniqueID & SYSTEMPARAMS_TABLE, 4)
        If Not bValid Then Err.Raise(-1, "CBlockScoring.ValidateTables", "The strategy database has an incorrect schema, and cannot be loaded!")

    End Sub

    ''' <summary>
    ''' Creates only the tables that are missing, so existing rows are kept.
    ''' </summary>
    Private Sub CreateAllTables(ByVal oConn As VelnoMex.CADOConnection, oIni As CIni)
        If Not oConn.TableExists(msUniqueID & INPUTS_TABLE) Then
            CreateVariableTable(oConn)
        End If
        If Not oConn.TableExists(msUniqueID & SYSTEMPARAMS_TABLE) Then
            CreateSystemParamsTable(oConn)
        End If
    End Sub

    ''' <summary>
    ''' Creates this side's data table: Rec, Symbol, Date, TargetDate, Target, then Input1..n,
    ''' Condition1..n and Use, with Rec as primary key. Example: 2 inputs give 11 columns.
    ''' SaveDataToTable must write the same columns.
    ''' </summary>
    Private Sub CreateDataTable(ByVal nNumInputs As Integer, ByVal bLong As Boolean)
        Dim nInput As Integer
        Dim sTableName As String
        Dim sSQL As String = ""
        Dim oConn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                                "Jet OLEDB:Engine Type=5;" & _
                                "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                "Jet OLEDB:Create System Database=False;" & _
                                "Jet OLEDB:Database Locking Mode=1;" & _
                                "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                "Jet OLEDB:Encrypt Database=False;" & _
                                "Jet OLEDB:Global Bulk Transactions=1;" & _
                                "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                "Jet OLEDB:Registry Path=;" & _
                                "Jet OLEDB:SFP=False;" & _
                                "Jet OLEDB:System database=;" & _
                                "Extended Properties=;" & _
                                "Mode=Share Deny None;" & _
                                "Persist Security Info=False;" & _
                                "Data Source=" & msStrategyPath)
        sTableName = msUniqueID & IIf(bLong, "_Data-L", "_Data-S")
        sSQL = "CREATE TABLE [" & sTableName
        sSQL = sSQL & "] ([Rec]                  INT NOT NULL, " & _
                    "[Symbol]                TEXT(255) NOT NULL, " & _
                    "[Date]                  DATE NOT NULL, " & _
                    "[TargetDate]            DATE NOT NULL, " & _
                    "[Target]                FLOAT NOT NULL, "

        For nInput = 1 To nNumInputs
            sSQL = sSQL & "[Input" & nInput & "]   FLOAT NOT NULL, "
        Next
        For nInput = 1 To nNumInputs
            sSQL = sSQL & "[Condition" & nInput & "]   BIT NOT NULL, "
        Next

        sSQL = sSQL & "[Use]   BIT NOT NULL, "
        sSQL = sSQL & "Primary Key ([Rec]))"
        oConn.Open()
        oConn.ExecuteNonQuery(sSQL)
        oConn.Close()

        oConn = Nothing

    End Sub

    ''' <summary>
    ''' The nine columns and key must match the checks in ValidateTables.
    ''' </summary>
    Private Sub CreateVariableTable(ByVal oConn As CADOConnection)
        Dim sSQL As String

        sSQL = "CREATE TABLE [" & msUniqueID & INPUTS_TABLE & "]" & _
            " ([Number]             INT NOT NULL, " & _
            "[Measurement]         TEXT(255) NOT NULL, " & _
            "[Condition]           TEXT(255) NOT NULL, " & _
            "[Symbol]              TEXT(255) NOT NULL, " & _
            "[Timeframe]           INT NOT NULL, " & _
            "[Dynamic]             BIT NOT NULL, " & _
            "[Tolerance]           INT NOT NULL, " & _
            "[Signal]              INT NOT NULL, " & _
            "[Type]                INT NOT NULL, " & _
            "Primary Key ([Number]))"
        Call oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' The four columns and the composite key must match the checks in ValidateTables.
    ''' </summary>
    Private Sub CreateSystemParamsTable(ByVal oConn As CADOConnection)
        Dim sSQL As String

        sSQL = "CREATE TABLE [" & msUniqueID & SYSTEMPARAMS_TABLE & "]" & _
            " ([Number]             INT NOT NULL, " & _
            "[Parameter]           INT NOT NULL, " & _
            "[ParameterName]       TEXT(255) NOT NULL, " & _
            "[Value]               SINGLE NOT NULL, " & _
            "Primary Key ([Number], [Parameter]))"
        Call oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Replaces all rows for one indicator name in "&lt;id&gt;_Parameters": it deletes them, then
    ''' inserts one row per parameter index with the parameter's name and value.
    ''' </summary>
    Private Sub AddInputParameter(ByVal oConnection As CADOConnection, _
                                ByVal oIndicator As ZenveLor.IZalviRo, _
                                ByVal sName As String)
        Dim nParam As Integer
        Dim sSQL As String
        Dim fValue As Single

        sSQL = "DELETE FROM [" & msUniqueID & "_Parameters] " & _
                "WHERE [Name]='" & SQLFixup(sName) & "'"
        Call oConnection.ExecuteNonQuery(sSQL)
        For nParam = 0 To oIndicator.NumParameters - 1
            fValue = oIndicator.ParameterValue(nParam)
            sSQL = "INSERT INTO [" & msUniqueID & "_Parameters] (" & _
                   "[Name], [Parameter], [ParameterName], [Value]" & _
                   ") VALUES ('" & _
                   SQLFixup(sName) & "', " & CStr(nParam) & ", '" & _
                   SQLFixup(oIndicator.ParameterName(nParam)) & "', " & _
                   NumericToUS(fValue) & _
                   ")"
            Call oConnection.ExecuteNonQuery(sSQL)
        Next nParam
    End Sub

    ''' <summary>
    ''' Disposes and reloads both input tables in Number order, then builds the relation in mdsData
    ''' again.
    ''' </summary>
    Private Sub LoadInputs(ByVal oConnection As CADOConnection)
        Dim sSQL As String

        If Not mdtNNInputs Is Nothing Then mdtNNInputs.Dispose()
        If Not mdtSystemParams Is Nothing Then mdtSystemParams.Dispose()
        If Not mdsData Is Nothing Then mdsData.Dispose()

        'Load input variables table:
        sSQL = "SELECT * FROM [" & msUniqueID & INPUTS_TABLE & "] ORDER BY Number ASC"
        mdtNNInputs = oConnection.GetDataTable(sSQL, msUniqueID & INPUTS_TABLE)
        sSQL = "SELECT * FROM [" & msUniqueID & SYSTEMPARAMS_TABLE & "] ORDER BY Number ASC, Parameter ASC"
        mdtSystemParams = oConnection.GetDataTable(sSQL, msUniqueID & SYSTEMPARAMS_TABLE)
        mdsData = VelnoMex.CADOConnection.ConnectTables("Parameters", mdtNNInputs, "Number", mdtSystemParams, "Number")
    End Sub

    ''' <summary>
    ''' Creates either matrix if missing, points it at msStrategyPath, sets its side's input count
    ''' and loads the shared settings. The two sides can have different input counts, because Both
    ''' inputs count for each side and single-side inputs for one side only.
    ''' </summary>
    Private Sub InitMatrices(ByVal sPath As String, ByVal oIni As CIni)
        If moLongMatrix Is Nothing Then moLongMatrix = New VTConsensusMatrixSolver110.CMatrix
        moLongMatrix.Path = msStrategyPath
        moLongMatrix.Inputs = CountInputs(mcolInputs, True)
        LoadINISettings(moLongMatrix, oIni)
        If moShortMatrix Is Nothing Then moShortMatrix = New VTConsensusMatrixSolver110.CMatrix
        moShortMatrix.Path = msStrategyPath
        moShortMatrix.Inputs = CountInputs(mcolInputs, False)

        LoadINISettings(moShortMatrix, oIni)
    End Sub

    ''' <summary>
    ''' Both matrices read the same keys, so the long and short sides always share these settings.
    ''' It also sets the block's fields mbLogScore, msVBATargetLong and msVBATargetshort, and the
    ''' selected symbol in local mode.
    ''' </summary>
    Public Sub LoadINISettings(ByRef oMatrix As VTConsensusMatrixSolver110.CMatrix, ByVal oIni As CIni)
        Const sPROCEDURE As String = "LoadINISettings"
        Dim sNativeStack As String = String.Empty

        Try
            oMatrix.NumBins = oIni.LoadData("Settings", "Order", 10)
            oMatrix.Automatic = oIni.LoadData("Settings", "Automatic", True)
            oMatrix.Population = oIni.LoadData("Settings", "Population", 100)
            oMatrix.Survivors = oIni.LoadData("Settings", "Survivors", 5)
            oMatrix.MutationRate = oIni.LoadData("Settings", "Mutation", 10)
            oMatrix.MaxSamples = oIni.LoadData("Settings", "MaxSamples", 10000)
            oMatrix.Epochs = oIni.LoadData("Convergence", "Epochs", 1000)
            oMatrix.ConvergenceStop = oIni.LoadData("Convergence", "ConvergenceStop", 100)
            oMatrix.DataMining = oIni.LoadData("Convergence", "DataMining", False)
            oMatrix.TrainFor = oIni.LoadData("Settings", "TrainFor", enuTrainFor.enuBoth)
            oMatrix.BackTest = oIni.LoadData("TrainPeriod", "BackTest", True)
            oMatrix.BarsPriorTo = oIni.LoadData("TrainPeriod", "NumBars", 1000)
            oMatrix.LastDate = oIni.LoadData("TrainPeriod", "LastDate", Today)
            oMatrix.Global = oIni.LoadData("Settings", "Global", True)
            oMatrix.Manual = oIni.LoadData("Settings", "Manual", False)

            If Not oMatrix.Global Then
                msSelectedSymbol = oIni.LoadData("Settings", "ShowSymbol", "")
            End If

            mbLogScore = oIni.LoadData("Settings", "LogScore", False)
            msVBATargetLong = oIni.LoadData("Settings", "VBATargetLong", "")
            msVBATargetshort = oIni.LoadData("Settings", "VBATargetShort", "")
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Matrix settings are saved from the long matrix only, under the same keys LoadINISettings
    ''' reads. "Order" holds NumBins.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As CIni)
        Call SaveStop(oIni, moStopNBar)
        Call SaveStop(oIni, moStopNPP)
        oIni.SaveData("LongCutoff", "Value", mfLongCutOff)
        oIni.SaveData("ShortCutoff", "Value", mfShortCutoff)
        oIni.SaveData("TargetCutoff", "Value", mbTargetCutoff)
        oIni.SaveData("Train", "Value", mbRetrain)
        oIni.SaveData("TargetType", "Value", mnTargetType)
        oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
        oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)
        oIni.SaveData("Settings", "ShowLong", mbShowLongSettings)
        oIni.SaveData("Settings", "ShowSymbol", CStr(IIf(msSelectedSymbol Is Nothing, "", msSelectedSymbol)))
        oIni.SaveData("Settings", "ShowDate", mdSelectedDate)
        oIni.SaveData("Settings", "ShowIndividual", mnSelectedIndividual)
        oIni.SaveData("Settings", "TargetParameter", mfTargetParameter)
        oIni.SaveData("Settings", "InputsLong", CountInputs(mcolInputs, True))
        oIni.SaveData("Settings", "InputsShort", CountInputs(mcolInputs, False))
        oIni.SaveData("Settings", "Automatic", moLongMatrix.Automatic)
        oIni.SaveData("Settings", "TrainFor", moLongMatrix.TrainFor)
        oIni.SaveData("Settings", "Order", moLongMatrix.NumBins)
        oIni.SaveData("Settings", "Automatic", moLongMatrix.Automatic)
        oIni.SaveData("Settings", "Population", moLongMatrix.Population)
        oIni.SaveData("Settings", "Survivors", moLongMatrix.Survivors)
        oIni.SaveData("Settings", "Mutation", moLongMatrix.MutationRate)
        oIni.SaveData("Settings", "MaxSamples", moLongMatrix.MaxSamples)
        oIni.SaveData("Convergence", "Epochs", moLongMatrix.Epochs)
        oIni.SaveData("Convergence", "ConvergenceStop", moLongMatrix.ConvergenceStop)
        oIni.SaveData("Convergence", "DataMining", moLongMatrix.DataMining)
        oIni.SaveData("TrainPeriod", "BackTest", moLongMatrix.BackTest)
        oIni.SaveData("TrainPeriod", "NumBars", moLongMatrix.BarsPriorTo)
        oIni.SaveData("TrainPeriod", "LastDate", moLongMatrix.LastDate)
        oIni.SaveData("Settings", "Global", moLongMatrix.Global)
        oIni.SaveData("Settings", "LogScore", mbLogScore)
        oIni.SaveData("Settings", "VBATargetLong", msVBATargetLong)
        oIni.SaveData("Settings", "VBATargetShort", msVBATargetshort)
        oIni.SaveData("Samples", "Collected", mbDataCollectionComplete)
        oIni.SaveData("Samples", "Collect", mbCollect)
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
    End Sub

    ''' <summary>
    ''' Writes every cached matrix table into the database behind oConn. The matrix tables of a side
    ''' are created first, so the Update calls that follow have target tables. Stats table n is
    ''' written from index n - 1.
    ''' </summary>
    Private Sub CopyMatrices(ByVal oConn As CADOConnection)
        Dim nStats As Integer
        Dim sTable As String
        Dim dtTable As DataTable

        Dim sTableName As String = "SELECT * FROM [" & msUniqueID
        Dim sOrderID As String = "] ORDER BY ID ASC"
        Dim sOrderEpoch As String = "] ORDER BY Epoch ASC"
        Dim sOrderBin As String = "] ORDER BY Bin ASC"

        If Not mdtMatrixL Is Nothing Then
            moLongMatrix.SetBinArray(GetInputTypes(mcolInputs, True))
            oConn.Open()
            moLongMatrix.CreateAllTables(oConn, True, msUniqueID, True)
            oConn.Close()
            sTable = sTableName & "_Matrix-L" & sOrderID & EditOrderStatement()
            dtTable = CADOConnection.CopyAdd(mdtMatrixL)
            oConn.Update(dtTable, sTable)
            If Not dtTable Is Nothing Then
                dtTable.Dispose()
                dtTable = Nothing
            End If
        End If

        If Not mdtMatrixS Is Nothing Then
            moShortMatrix.SetBinArray(GetInputTypes(mcolInputs, False))
            oConn.Open()
            moShortMatrix.CreateAllTables(oConn, False, msUniqueID, True)
            oConn.Close()
            sTable = sTableName & "_Matrix-S" & sOrderID & EditOrderStatement()
            dtTable = CADOConnection.CopyAdd(mdtMatrixS)
            oConn.Update(dtTable, sTable)
            If Not dtTable Is Nothing Then
                dtTable.Dispose()
                dtTable = Nothing
            End If
        End If

        If Not mdtGridL Is Nothing Then
            sTable = sTableName & "_Grid-L" & sOrderID & EditOrderStatement()
            dtTable = CADOConnection.CopyAdd(mdtGridL)
            oConn.Update(dtTable, sTable)
            If Not dtTable Is Nothing Then
                dtTable.Dispose()
                dtTable = Nothing
            End If
        End If

        If Not mdtGridS Is Nothing Then
            sTable = sTableName & "_Grid-S" & sOrderID & EditOrderStatement()
            dtTable = CADOConnection.CopyAdd(mdtGridS)
            oConn.Update(dtTable, sTable)
            If Not dtTable Is Nothing Then
                dtTable.Dispose()
                dtTable = Nothing
            End If
        End If

        If Not mdtOutputGridL Is Nothing Then
            sTable = sTableName & "_OutputGrid-L" & sOrderID & EditOrderStatement()
            dtTable = CADOConnection.CopyAdd(mdtOutputGridL)
            oConn.Update(dtTable, sTable)
            If Not dtTable Is Nothing Then
                dtTable.Dispose()
                dtTable = Nothing
            End If
        End If

        If Not mdtOutputGridS Is Nothing Then
            sTable = sTableName & "_OutputGrid-S" & sOrderID & EditOrderStatement()
            dtTable = CADOConnection.CopyAdd(mdtOutputGridS)
            oConn.Update(dtTable, sTable)
            If Not dtTable Is Nothing Then
                dtTable.Dispose()
                dtTable = Nothing
            End If
        End If

        If Not mdtCertaintyL Is Nothing Then
            sTable = sTableName & "_Certainty-L" & sOrderEpoch & EditOrderStatement()
            dtTable = CADOConnection.CopyAdd(mdtCertaintyL)
            oConn.Update(dtTable, sTable)
            If Not dtTable Is Nothing Then
                dtTable.Dispose()
                dtTable = Nothing
            End If
        End If

        If Not mdtCertaintyS Is Nothing Then
            sTable = sTableName & "_Certainty-S" & sOrderEpoch & EditOrderStatement()
            dtTable = CADOConnection.CopyAdd(mdtCertaintyS)
            oConn.Update(dtTable, sTable)
            If Not dtTable Is Nothing Then
                dtTable.Dispose()
                dtTable = Nothing
            End If
        End If

        If Not madtStatsL Is Nothing Then
            For nStats = 1 To madtStatsL.Length
                sTable = sTableName & "_Stats" & CStr(nStats) & "-L" & sOrderBin & EditOrderStatement()
                dtTable = CADOConnection.CopyAdd(madtStatsL(nStats - 1))
                oConn.Update(dtTable, sTable)
                If Not dtTable Is Nothing Then
                    dtTable.Dispose()
                    dtTable = Nothing
                End If
            Next
        End If

        If Not madtStatsS Is Nothing Then
            For nStats = 1 To madtStatsS.Length
                sTable = sTableName & "_Stats" & CStr(nStats) & "-S" & sOrderBin & EditOrderStatement()
                dtTable = CADOConnection.CopyAdd(madtStatsS(nStats - 1))
                oConn.Update(dtTable, sTable)
                If Not dtTable Is Nothing Then
                    dtTable.Dispose()
                    dtTable = Nothing
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Local mode adds Symbol as a second sort key. Example: "] ORDER BY ID ASC" becomes "] ORDER
    ''' BY ID ASC, Symbol ASC".
    ''' </summary>
    Private Function EditOrderStatement() As String
        EditOrderStatement = ""

        If moLongMatrix.Global = False Then
            EditOrderStatement = EditOrderStatement & ", Symbol ASC"
        End If

    End Function

    ''' <summary>
    ''' Sets nSamples and returns True only when the side is enabled and its data table is missing,
    ''' which means the table needs creating. A disabled side gives 0 and False, and an existing
    ''' table gives its row count and False.
    ''' </summary>
    Private Function CountSamples(ByVal bLong As Boolean, ByRef nSamples As Integer) As Boolean
        Dim sTable As String
        Dim oDB As dao.Database
        Dim bExists As Boolean
        Dim oRecSet As dao.Recordset
        Dim sSQL As String
        Dim oConn As CADOConnection

        If bLong Then
            If moLongMatrix.TrainFor = CMatrix.enuTrainFor.enuShort Then
                nSamples = 0
                Exit Function
            End If
            sTable = msUniqueID & "_Data-L"
        Else
            If moShortMatrix.TrainFor = CMatrix.enuTrainFor.enuLong Then
                nSamples = 0
                Exit Function
            End If
            sTable = msUniqueID & "_Data-S"
        End If

        'Try open file in ADO:
        oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                    "Jet OLEDB:Engine Type=5;" & _
                    "Jet OLEDB:Compact Without Replica Repair=False;" & _
                    "Jet OLEDB:Create System Database=False;" & _
                    "Jet OLEDB:Database Locking Mode=1;" & _
                    "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                    "Jet OLEDB:Encrypt Database=False;" & _
                    "Jet OLEDB:Global Bulk Transactions=1;" & _
                    "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                    "Jet OLEDB:Registry Path=;" & _
                    "Jet OLEDB:SFP=False;" & _
                    "Jet OLEDB:System database=;" & _
                    "Extended Properties=;" & _
                    "Mode=Share Deny None;" & _
                    "Persist Security Info=False;" & _
                    "Data Source=" & msStrategyPath)
        oConn.Open()
        bExists = oConn.TableExists(sTable)
        oConn.Close()
        oConn.Dispose()
        oConn = Nothing
        If Not bExists Then
            nSamples = 0
            Return True
        End If

        ' The row count is read through DAO on its own database handle.
        oDB = goDBEngine.OpenDatabase(msStrategyPath, False, False)
        sSQL = "SELECT COUNT(*) AS RecNum FROM [" & sTable & "]"
        oRecSet = oDB.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
        nSamples = oRecSet.Fields("RecNum").Value
        oRecSet.Close()
        oDB.Close()
        oDB = Nothing
    End Function

    Private Sub RemoveEmptyTables()
        RemoveEmptyDataTable(True)
        RemoveEmptyDataTable(False)
    End Sub

    ''' <summary>
    ''' Drops this side's data table when it exists and CountSamples gives 0. A side turned off by
    ''' TrainFor also gives 0, so its data table is dropped too.
    ''' </summary>
    Private Sub RemoveEmptyDataTable(ByVal bLong As Boolean)
        Dim sTable As String
        Dim bExists As Boolean
        Dim nSamples As Integer
        Dim oConn As CADOConnection

        sTable = msUniqueID & IIf(bLong, "_Data-L", "_Data-S")

        'Try open file in ADO:
        oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                    "Jet OLEDB:Engine Type=5;" & _
                    "Jet OLEDB:Compact Without Replica Repair=False;" & _
                    "Jet OLEDB:Create System Database=False;" & _
                    "Jet OLEDB:Database Locking Mode=1;" & _
                    "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                    "Jet OLEDB:Encrypt Database=False;" & _
                    "Jet OLEDB:Global Bulk Transactions=1;" & _
                    "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                    "Jet OLEDB:Registry Path=;" & _
                    "Jet OLEDB:SFP=False;" & _
                    "Jet OLEDB:System database=;" & _
                    "Extended Properties=;" & _
                    "Mode=Share Deny None;" & _
                    "Persist Security Info=False;" & _
                    "Data Source=" & msStrategyPath)
        oConn.Open()
        bExists = oConn.TableExists(sTable)
        oConn.Close()

        If bExists Then
            CountSamples(bLong, nSamples)
            If nSamples <= 0 Then
                oConn.Open()
                oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
                oConn.Close()
            End If
        End If
        oConn.Dispose()
    End Sub

    ''' <summary>
    ''' Loads the settings into both matrices, then loads the trained matrices.
    ''' </summary>
    Private Sub InitializeNetworksFromDB(ByVal oIni As CIni)
        Call LoadINISettings(moLongMatrix, oIni)
        Call LoadINISettings(moShortMatrix, oIni)

        Call LoadNetworksFromDB(oIni)
    End Sub

    ''' <summary>
    ''' Loads the trained tables once, then builds one matMatrix entry per symbol from them. Local
    ''' mode takes the symbol list from GetTrainedNets; Global mode uses one entry with no symbol.
    ''' Each entry gets new matrices loaded for its symbol, so moLongMatrix and moShortMatrix end up
    ''' holding the last entry's pair. If any table fails to load, matMatrix keeps its previous
    ''' value.
    ''' </summary>
    Public Sub LoadNetworksFromDB(ByVal oIni As CIni)
        Const sPROCEDURE As String = "LoadNetworksFromDB"

        Dim omadtLongStats() As DataTable
        Dim omadtShortStats() As DataTable
        Dim bHaveNetworkLinks As Boolean
        Dim nNets As Integer
        Dim nNetIndex As Integer
        Dim oConn As CADOConnection
        Dim sSymbol As String
        Dim bHaveAILong As Boolean
        Dim bHaveAIShort As Boolean
        Dim bHaveAI As Boolean
        Dim dtLongMatrix As DataTable
        Dim dtLongGrid As DataTable
        Dim dtLongOutput As DataTable
        Dim dtLongCertainty As DataTable
        Dim dtShortMatrix As DataTable
        Dim dtShortGrid As DataTable
        Dim dtShortOutput As DataTable
        Dim dtShortCertainty As DataTable
        Dim nMatrix As Integer
        Dim asSymbol() As String
        Dim sNativeStack As String = String.Empty

        Try
            nNets = 1
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
                                    "Jet OLEDB:Engine Type=5;" & _
                                    "Jet OLEDB:Compact Without Replica Repair=False;" & _
                                    "Jet OLEDB:Create System Database=False;" & _
                                    "Jet OLEDB:Database Locking Mode=1;" & _
                                    "Jet OLEDB:Don't Copy Locale on Compact=False;" & _
                                    "Jet OLEDB:Encrypt Database=False;" & _
                                    "Jet OLEDB:Global Bulk Transactions=1;" & _
                                    "Jet OLEDB:Global Partial Bulk Ops=2;" & _
                                    "Jet OLEDB:Registry Path=;" & _
                                    "Jet OLEDB:SFP=False;" & _
                                    "Jet OLEDB:System database=;" & _
                                    "Extended Properties=;" & _
                                    "Mode=Share Deny None;" & _
                                    "Persist Security Info=False;" & _
                                    "Data Source=" & msStrategyPath)
            oConn.Open()
            Call moLongMatrix.CheckMatrixExistance(oConn, msUniqueID, bHaveAILong, bHaveAIShort)

            bHaveAI = bHaveAILong Or bHaveAIShort

            If bHaveAI AndAlso Not moLongMatrix.Global Then
                bHaveNetworkLinks = moLongMatrix.GetTrainedNets(oConn, msUniqueID, asSymbol)
                ' Example: three trained symbols give nNets 3 and three matMatrix entries.
                If bHaveNetworkLinks Then nNets = asSymbol.Length
            End If

            If bHaveAI Then
                If bHaveAILong AndAlso Not moLongMatrix.LoadDataTables(oConn, True, msUniqueID, dtLongMatrix, dtLongGrid, dtLongOutput, dtLongCertainty, omadtLongStats) Then
                    bHaveAI = False
                End If
            End If

            If bHaveAI Then
                If bHaveAIShort AndAlso Not moLongMatrix.LoadDataTables(oConn, False, msUniqueID, dtShortMatrix, dtShortGrid, dtShortOutput, dtShortCertainty, omadtShortStats) Then
                    bHaveAI = False
                End If
            End If

            If bHaveAI Then
                ReDim matMatrix(nNets - 1)
                For nMatrix = 0 To nNets - 1
                    ' In Global mode sSymbol is never assigned, so LoadMatrix receives Nothing for
                    ' the symbol.
                    If bHaveNetworkLinks Then sSymbol = asSymbol(nMatrix)

                    matMatrix(nNetIndex) = New VTConsensusMatrixSolver110.CSymbolMatrix
                    If bHaveAILong Then
                        moLongMatrix = New CMatrix
                        'Note: the grid 1,1 spot is always removed in LoadMatrix(..)
                        LoadINISettings(moLongMatrix, oIni)
                        moLongMatrix.Inputs = CountInputs(mcolInputs, True)
                        moLongMatrix.LoadMatrix(dtLongMatrix, dtLongGrid, dtLongOutput, sSymbol, _
                            modAIUtils.GetInputTypes(mcolInputs, True))
                        moLongMatrix.SetBinArray(modAIUtils.GetInputTypes(mcolInputs, True))
                        matMatrix(nNetIndex).LongMatrix = New CMatrix
                        matMatrix(nNetIndex).LongMatrix = moLongMatrix
                    End If
                    If bHaveAIShort Then
                        moShortMatrix = New CMatrix
                        LoadINISettings(moShortMatrix, oIni)
                        moShortMatrix.Inputs = CountInputs(mcolInputs, False)
                        moShortMatrix.LoadMatrix(dtShortMatrix, _
                            dtShortGrid, dtShortOutput, sSymbol, _
                            modAIUtils.GetInputTypes(mcolInputs, False))
                        moShortMatrix.SetBinArray(modAIUtils.GetInputTypes(mcolInputs, False))
                        matMatrix(nNetIndex).ShortMatrix = New CMatrix
                        matMatrix(nNetIndex).ShortMatrix = moShortMatrix
                    End If
                    matMatrix(nNetIndex).Symbol = sSymbol
                    nNetIndex = nNetIndex + 1
                Next
            End If
            oConn.Close()
            oConn.Dispose()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

#End Region

End Class
