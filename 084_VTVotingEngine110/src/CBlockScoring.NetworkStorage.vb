' Persists and restores the scoring block's neural-network state in the strategy database at
' msStrategyPath, in tables prefixed with msUniqueID: settings go to an INI, cached weight, grid
' and certainty tables are written back, sample tables are counted or dropped, and trained
' networks are loaded into matNN. Data collection runs in two steps. InitializeDataCollection
' resets stops and the training date range. PerformDataCollection then creates any missing sample
' tables, collects data, widens mdTrainDateStart/mdTrainDateEnd and rebuilds the dynamic period
' boundaries. TrainType reads those boundaries to choose between full and resumed training.
' Dynamic, Global, Cluster and TrainFor are read from moLongNN for both sides in most places, so
' the long network's settings shape the short side's tables too.
Imports ZenveLor.modTradingToolRegistry
Imports ZenveLor.modCommon
Imports ZenveLor.modOTError
Imports ZenveLor.modIni
Imports ZenveLor.modDatabase
Imports dao
Imports VTVotingEngine110.modAIUtils
Imports VelnoMex.modUtility
Imports VelnoMex.modMath
Imports VTNeuralNetworkSolver110
Imports VTNeuralNetworkSolver110.CNeuralNetwork

Partial Public Class CBlockScoring
    Inherits ZenveLor.CStrategyBlockBase
    Implements System.Runtime.Serialization.ISerializable, IDisposable

    ''' <summary>
    ''' Sample counts of the long and short data tables, filled by CountSamples. Both stay 0 when a
    ''' table is missing or its side is excluded by TrainFor.
    ''' </summary>
    Private mnLongSamples As Integer
    Private mnShortSamples As Integer

    ''' <summary>
    ''' Cached network tables for the long (L) and short (S) sides. CopyNetworks writes each one
    ''' that is not Nothing to its matching database table and skips the rest.
    ''' </summary>
    Private mdtWihL As DataTable
    Private mdtWihS As DataTable
    Private mdtWhhL As DataTable
    Private mdtWhhS As DataTable
    Private mdtWhoL As DataTable
    Private mdtWhoS As DataTable
    Private mdtGridL As DataTable
    Private mdtGridS As DataTable
    Private mdtCertaintyL As DataTable
    Private mdtCertaintyS As DataTable

    ''' <summary>
    ''' One entry per dynamic period, or per date x symbol x individual combination.
    ''' InitializeDynamicBoundaries fills it with period windows and LoadNetworksFromDB fills it
    ''' with loaded networks. TrainType reads the EndDataCollection and Trained flags.
    ''' </summary>
    Private matNN() As VTNeuralNetworkSolver110.CDynamicClusterNetwork

    ''' <summary>
    ''' Writes the block's section/key pairs to the INI. Convergence, train-period, preprocessing,
    ''' Global/Dynamic/Cluster, TrainFor and OutlierStDev are taken only from moLongNN, so no
    ''' separate short values exist for them.
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As VelnoMex.CIni)

        ' The two stop objects are saved first through SaveStop, before the block's own keys.
        SaveStop(oIni, moStopNBar)
        SaveStop(oIni, moStopNPP)

        oIni.SaveData("LongCutoff", "Value", mfLongCutoff)
        oIni.SaveData("ShortCutoff", "Value", mfShortCutoff)
        oIni.SaveData("TargetCutoff", "Value", mbTargetCutoff)
        oIni.SaveData("Settings", "TickMultiplier", mfTickMultiplier)

        oIni.SaveData("Train", "Value", mbRetrain)
        oIni.SaveData("Samples", "Collect", mbCollect)
        ' Enum settings such as TargetType are stored as their integer values through CInt.
        oIni.SaveData("TargetType", "Value", CInt(mnTargetType))
        oIni.SaveData("Samples", "StartDate", mdTrainDateStart)
        oIni.SaveData("Samples", "EndDate", mdTrainDateEnd)

        oIni.SaveData("Settings", "ShowLong", mbShowLongSettings)
        ' A Nothing symbol is written as an empty string rather than passing Nothing to SaveData.
        oIni.SaveData("Settings", "ShowSymbol", CStr(IIf(msSelectedSymbol Is Nothing, "", msSelectedSymbol)))
        oIni.SaveData("Settings", "ShowDate", mdSelectedDate)
        oIni.SaveData("Settings", "ShowIndividual", mnSelectedIndividual)
        oIni.SaveData("Settings", "IgnoreNewSamples", mnIgnoreSamples)
        oIni.SaveData("Settings", "TargetParameter", mfTargetParameter)

        oIni.SaveData("Settings", "AutomaticLong", moLongNN.Automatic)
        oIni.SaveData("Settings", "AutomaticShort", moShortNN.Automatic)
        oIni.SaveData("Settings", "TrainFor", CInt(moLongNN.TrainFor))
        oIni.SaveData("Settings", "InputsLong", CInt(moLongNN.Inputs))
        oIni.SaveData("Settings", "InputsShort", CInt(moShortNN.Inputs))
        oIni.SaveData("Settings", "ExtraLayerLong", moLongNN.ExtraLayer)
        oIni.SaveData("Settings", "ExtraLayerShort", moShortNN.ExtraLayer)
        oIni.SaveData("Settings", "TransferFunctionLong", CInt(moLongNN.TransferFunction))
        oIni.SaveData("Settings", "TransferFunctionShort", CInt(moShortNN.TransferFunction))
        oIni.SaveData("Settings", "HiddenNeuronsLong", CInt(moLongNN.HiddenNeurons))
        oIni.SaveData("Settings", "HiddenNeuronsShort", CInt(moShortNN.HiddenNeurons))
        oIni.SaveData("Settings", "HiddenNeuronsExtraLong", CInt(moLongNN.HiddenNeuronsTwo))
        oIni.SaveData("Settings", "HiddenNeuronsExtraShort", CInt(moShortNN.HiddenNeuronsTwo))
        oIni.SaveData("Settings", "MaxSamplesLong", moLongNN.MaxSamples)
        oIni.SaveData("Settings", "MaxSamplesShort", moShortNN.MaxSamples)
        oIni.SaveData("Settings", "LearningRateLong", moLongNN.LearningRate)
        oIni.SaveData("Settings", "AdaptiveLong", moLongNN.Adaptive)
        oIni.SaveData("Settings", "AdaptiveShort", moShortNN.Adaptive)
        oIni.SaveData("Settings", "LearningRateShort", moShortNN.LearningRate)
        oIni.SaveData("Settings", "MomentumLong", moLongNN.Momentum)
        oIni.SaveData("Settings", "MomentumShort", moShortNN.Momentum)
        oIni.SaveData("Settings", "MaxErrorLong", moLongNN.MaxError)
        oIni.SaveData("Settings", "OutlierStDev", moLongNN.OutlierStDev)
        oIni.SaveData("Settings", "MaxErrorShort", moShortNN.MaxError)

        oIni.SaveData("Convergence", "Epochs", moLongNN.Epochs)
        oIni.SaveData("Convergence", "Precision", moLongNN.Precision)
        oIni.SaveData("Convergence", "Validation", moLongNN.Validation)
        oIni.SaveData("Convergence", "ValidationSamples", moLongNN.ValidationSamples)
        oIni.SaveData("Convergence", "Generalization", moLongNN.Generalization)
        oIni.SaveData("Convergence", "GeneralizationSamples", moLongNN.GeneralizationSamples)

        oIni.SaveData("TrainPeriod", "BackTest", moLongNN.BackTest)
        oIni.SaveData("TrainPeriod", "NumBars", moLongNN.BarsPriorTo)
        oIni.SaveData("TrainPeriod", "LastDate", moLongNN.LastDate)
        oIni.SaveData("Settings", "Global", moLongNN.Global)
        oIni.SaveData("Settings", "Dynamic", moLongNN.Dynamic)
        oIni.SaveData("Settings", "DynamicStep", CInt(moLongNN.DynamicStep))
        oIni.SaveData("Settings", "Cluster", moLongNN.Cluster)
        oIni.SaveData("Settings", "NumIndividuals", moLongNN.NumIndividuals)
        oIni.SaveData("Preprocessing", "WarmUp", moLongNN.WarmUp)
        oIni.SaveData("Preprocessing", "Discretize", moLongNN.Discretize)
        oIni.SaveData("Preprocessing", "NumBins", CInt(moLongNN.NumBins))
        oIni.SaveData("Preprocessing", "DataMining", moLongNN.DataMining)
        oIni.SaveData("Preprocessing", "RescaleMethod", CInt(moLongNN.RescaleMethod))
        oIni.SaveData("Preprocessing", "RescalingRange", moLongNN.SamplesOutOfRange)
        oIni.SaveData("Settings", "LogScore", mbLogScore)

        oIni.SaveData("Settings", "VBATargetLong", msVBATargetLong)
        oIni.SaveData("Settings", "VBATargetShort", msVBATargetshort)

        oIni.SaveData("Settings", "ClusterMethod", CInt(mnClusterMethod))
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)

    End Sub

    ''' <summary>
    ''' Each branch builds a SELECT statement rather than a bare table name, for example ID "ABC",
    ''' long side, Global False, Dynamic True, Cluster False gives "SELECT * FROM [ABC_Grid-L] ORDER
    ''' BY ID ASC, Symbol ASC, Date ASC". A CopyAdd copy of the cached table is passed with it to
    ''' oConn.Update.
    ''' </summary>
    Private Sub CopyNetworks(ByVal oConn As VelnoMex.CADOConnection)

        Dim sTable As String
        Dim sTemp As String
        Dim sOrderBy As String
        Dim sOrderByDates As String
        Dim dt As DataTable

        sTemp = "SELECT * FROM [" & msUniqueID
        sOrderBy = "] ORDER BY ID ASC"
        sOrderByDates = "] ORDER BY Epoch ASC"

        If mdtWihL IsNot Nothing Then
            ' The connection is opened only around CreateAllTables and closed again before Update.
            ' Tables are created here and in the short input-hidden branch only, so the other
            ' branches of a side write without CreateAllTables being called in this method.
            oConn.Open()
            Call moLongNN.CreateAllTables(oConn, True, msUniqueID)
            oConn.Close()
            sTable = sTemp & "_Winputhidden-L" & sOrderBy & EditOrderStatement(True)
            ' The temporary copy is disposed after Update. The cached field mdtWihL is neither
            ' disposed nor cleared here.
            dt = VelnoMex.CADOConnection.CopyAdd(mdtWihL)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If

        If mdtWihS IsNot Nothing Then
            oConn.Open()
            Call moShortNN.CreateAllTables(oConn, False, msUniqueID)
            oConn.Close()
            sTable = sTemp & "_Winputhidden-S" & sOrderBy & EditOrderStatement(False)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtWihS)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If

        If mdtWhhL IsNot Nothing Then
            sTable = sTemp & "_Whiddenhidden-L" & sOrderBy & EditOrderStatement(True)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtWhhL)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If
        If mdtWhhS IsNot Nothing Then
            sTable = sTemp & "_Whiddenhidden-S" & sOrderBy & EditOrderStatement(False)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtWhhS)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If

        If mdtWhoL IsNot Nothing Then
            sTable = sTemp & "_Whiddenoutput-L" & sOrderBy & EditOrderStatement(True)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtWhoL)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If
        If mdtWhoS IsNot Nothing Then
            sTable = sTemp & "_Whiddenoutput-S" & sOrderBy & EditOrderStatement(False)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtWhoS)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If

        If mdtGridL IsNot Nothing Then
            sTable = sTemp & "_Grid-L" & sOrderBy & EditOrderStatement(True)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtGridL)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If
        If mdtGridS IsNot Nothing Then
            sTable = sTemp & "_Grid-S" & sOrderBy & EditOrderStatement(False)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtGridS)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If

        If mdtCertaintyL IsNot Nothing Then
            ' Certainty tables are ordered by Epoch instead of ID. The extra
            ' symbol/date/individual keys are appended after it in the same way.
            sTable = sTemp & "_Certainty-L" & sOrderByDates & EditOrderStatement(True)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtCertaintyL)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If
        If mdtCertaintyS IsNot Nothing Then
            sTable = sTemp & "_Certainty-S" & sOrderByDates & EditOrderStatement(False)
            dt = VelnoMex.CADOConnection.CopyAdd(mdtCertaintyS)
            Call oConn.Update(dt, sTable)
            If dt IsNot Nothing Then
                dt.Dispose()
                dt = Nothing
            End If
        End If


    End Sub

    ''' <summary>
    ''' Returns extra ORDER BY keys for one side, each starting with a comma so it can follow "ORDER
    ''' BY ID ASC" or "ORDER BY Epoch ASC". The keys are appended in the order Symbol, Date,
    ''' Individual. It returns an empty string when the network is global, not dynamic and not
    ''' clustered. Individual carries no direction, so SQL's default ascending order applies.
    ''' </summary>
    Private Function EditOrderStatement(ByVal bLong As Boolean) As String

        Dim sQuery As String = ""

        If bLong Then
            If Not moLongNN.Global Then
                sQuery = sQuery & ", Symbol ASC"
            End If
            If moLongNN.Dynamic Then
                sQuery = sQuery & ", Date ASC"
            End If
            If moLongNN.Cluster Then
                sQuery = sQuery & ", Individual"
            End If
        Else
            If Not moShortNN.Global Then
                sQuery = sQuery & ", Symbol ASC"
            End If
            If moShortNN.Dynamic Then
                sQuery = sQuery & ", Date ASC"
            End If
            If moShortNN.Cluster Then
                sQuery = sQuery & ", Individual"
            End If
        End If

        Return sQuery

    End Function
    ''' <summary>
    ''' Returns True only when the side is included but its data table does not exist, which tells
    ''' PerformDataCollection to create it. Otherwise it returns False with nSamples set to 0 when
    ''' TrainFor excludes the side, or to the row count when the table exists. The exclusion test
    ''' reads moLongNN.TrainFor for both sides: with TrainFor = enuShort, a long request gives 0 and
    ''' False.
    ''' </summary>
    Private Function CountSamples(ByVal bLong As Boolean, _
                                  ByRef nSamples As Integer) As Boolean

        Dim oConn As VelnoMex.CADOConnection
        Dim db As Database
        Dim rs As Recordset
        Dim bExists As Boolean
        Dim sSQL As String
        Dim sTable As String

        If bLong Then
            If moLongNN.TrainFor = enuTrainFor.enuShort Then
                nSamples = 0
                Return False
            End If
            sTable = msUniqueID & "_Data-L"
        Else
            If moLongNN.TrainFor = enuTrainFor.enuLong Then
                nSamples = 0
                Return False
            End If
            sTable = msUniqueID & "_Data-S"
        End If

        ' Table existence is checked through ADO on the same Jet file that DAO then opens to count
        ' rows. The ADO connection is disposed before DAO opens the file.
        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        oConn.Open()
        bExists = oConn.TableExists(sTable)
        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

        If Not bExists Then
            nSamples = 0
            Return True
        End If

        db = VelnoMex.modUtility.goDBEngine.OpenDatabase(msStrategyPath)

        ' COUNT(*) is aliased RecNum so the single result field can be read by name below.
        sSQL = "SELECT COUNT(*) AS RecNum FROM [" & sTable & "]"
        rs = db.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)

        nSamples = rs.Fields("RecNum").Value

        rs.Close()
        db.Close()
        db = Nothing

        Return False

    End Function

    ''' <summary>
    ''' Runs the empty-table cleanup for the long side and then the short side.
    ''' </summary>
    Private Sub RemoveEmptyTables()

        RemoveEmptyDataTable(True)
        RemoveEmptyDataTable(False)

    End Sub

    ''' <summary>
    ''' Drops the side's data table when CountSamples reports zero rows. CountSamples also reports
    ''' zero when TrainFor excludes this side, so an excluded side's table is dropped whatever it
    ''' holds.
    ''' </summary>
    Private Sub RemoveEmptyDataTable(ByVal bLong As Boolean)

        Dim bExists As Boolean
        Dim nSamples As Integer
        Dim sTable As String = msUniqueID & CStr(IIf(bLong, "_Data-L", "_Data-S"))
        Dim oConn As VelnoMex.CADOConnection

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        ' Finally disposes the connection even if the existence check or the DROP throws.
        Try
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
        Finally
            oConn.Dispose()
        End Try

    End Sub


    ''' <summary>
    ''' Walks trade dates from the training start up to the trade date after the last bar. Each time
    ''' the DynamicStep period rolls over, it writes a CDynamicClusterNetwork whose data window ends
    ''' at the new date and whose analysis runs to the next boundary. nNetwork restarts at 0, so
    ''' ReDim Preserve rewrites matNN from its first entry. If no rollover is found, the existing
    ''' array is left unchanged.
    ''' </summary>
    Private Sub InitializeDynamicBoundaries(ByVal oDP As ZenveLor.CNSDPBase)

        Dim nNetwork As Integer
        Dim bCalc As Boolean
        Dim lRecNew As Integer
        Dim dtNewTradeDate As Date

        If oDP.NumRec <= 0 Then Return
        If moLongNN.Dynamic = False Then Return
        If mdTrainDateStart >= mdTrainDateEnd Then Return
        Dim dtTradeDate As Date = mdTrainDateStart
        ' Uses the trade date after the last bar as the loop limit, so a rollover between the last
        ' bar and the next session is still detected.
        Dim dtLastTrade As Date = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NextTradeDate(oDP.Date(oDP.NumRec - 1))

        'Don't regenerate the cluster boundaries, if not necessary
        If matNN Is Nothing OrElse matNN.Length = 0 OrElse matNN(0).StartDataCollection = Nothing Then
            'Do nothing
        ElseIf matNN(0).StartDataCollection <= mdTrainDateStart AndAlso matNN(matNN.Length - 1).EndAnalysis >= mdTrainDateEnd Then
            ' The existing windows already cover the whole training range, so they are kept.
            Return
        ElseIf mdTrainDateStart > matNN(0).StartDataCollection AndAlso matNN(0).StartDataCollection <> Nothing Then
            ' The training start lies after the earliest existing window, so walking starts from
            ' that window's earlier start and its periods are regenerated.
            dtTradeDate = matNN(0).StartDataCollection
        End If

        Do While dtTradeDate < dtLastTrade

            dtNewTradeDate = oDP.TradePeriod(oDP.Periodicity, oDP.Compression).NextTradeDate(dtTradeDate)
            ' Detects a period rollover between consecutive trade dates. Weekly fires when
            ' DayOfWeek falls, for example Friday (5) to Monday (1). Monthly fires when the day of
            ' month falls, for example 31 to 1. Quarterly and biyearly also require the new month
            ' to open a quarter or half year. Yearly fires when the year increases.
            Select Case moLongNN.DynamicStep
                Case CNeuralNetwork.enuDynamicStepType.enuDaily
                    bCalc = (dtTradeDate.DayOfYear <> dtNewTradeDate.DayOfYear)
                Case CNeuralNetwork.enuDynamicStepType.enuWeekly
                    bCalc = (dtTradeDate.DayOfWeek > dtNewTradeDate.DayOfWeek)
                Case CNeuralNetwork.enuDynamicStepType.enuMonthly
                    bCalc = (dtTradeDate.Day > dtNewTradeDate.Day)
                Case CNeuralNetwork.enuDynamicStepType.enuQuarterly
                    bCalc = (dtTradeDate.Day > dtNewTradeDate.Day) And (dtNewTradeDate.Month = 1 Or dtNewTradeDate.Month = 4 Or dtNewTradeDate.Month = 7 Or dtNewTradeDate.Month = 10)
                Case CNeuralNetwork.enuDynamicStepType.enuBiyearly
                    bCalc = (dtTradeDate.Day > dtNewTradeDate.Day) And (dtNewTradeDate.Month = 1 Or dtNewTradeDate.Month = 7)
                Case CNeuralNetwork.enuDynamicStepType.enuYearly
                    bCalc = dtTradeDate.Year < dtNewTradeDate.Year
            End Select

            If bCalc Then
                ReDim Preserve matNN(nNetwork)
                matNN(nNetwork) = New VTNeuralNetworkSolver110.CDynamicClusterNetwork
                lRecNew = oDP.FindRecordByDate(dtNewTradeDate)
                ' The data window starts BarsPriorTo bars before the new date, clamped at bar 0.
                ' With lRecNew 250 and BarsPriorTo 200 it starts at bar 50; with lRecNew 120 it
                ' starts at bar 0.
                matNN(nNetwork).StartDataCollection = oDP.Date(Math.Max(lRecNew - moLongNN.BarsPriorTo, 0))
                matNN(nNetwork).EndDataCollection = dtNewTradeDate
                ' EndAnalysis is first set to the training end. The previous window is then cut
                ' back to this boundary, so consecutive windows chain end to start.
                matNN(nNetwork).EndAnalysis = mdTrainDateEnd
                If nNetwork > 0 Then matNN(nNetwork - 1).EndAnalysis = dtNewTradeDate
                nNetwork = nNetwork + 1
            End If

            dtTradeDate = dtNewTradeDate

        Loop

    End Sub

    ''' <summary>
    ''' Chooses full training when a DynamicStep boundary has passed since the latest collected
    ''' data, and resumed training otherwise. Non-dynamic settings and an empty matNN always give
    ''' full training.
    ''' </summary>
    Private Function TrainType() As ZenveLor.enuAITrain

        Dim nNetwork As Integer
        Dim dtLastData As Date
        Dim dtNewTradeDate As Date
        Dim bCalc As Boolean
        Dim nNewTradeDays As Integer
        Dim dtToday As Date

        If moLongNN Is Nothing OrElse moLongNN.Dynamic = False Then Return ZenveLor.enuAITrain.enuAITrainFull
        If matNN Is Nothing OrElse matNN.Length = 0 Then Return ZenveLor.enuAITrain.enuAITrainFull

        ' matNN(0) seeds the latest date whether or not it was trained. Later entries only count
        ' if trained on either side.
        dtLastData = matNN(0).EndDataCollection
        For nNetwork = 1 To matNN.Length - 1
            If matNN(nNetwork).EndDataCollection > dtLastData Then
                If matNN(nNetwork).TrainedLong Or matNN(nNetwork).TrainedShort Then
                    dtLastData = matNN(nNetwork).EndDataCollection
                End If
            End If
        Next nNetwork

        dtToday = Today
        ' Data collected up to a future date needs no new period, so training resumes.
        If dtToday < dtLastData Then Return ZenveLor.enuAITrain.enuAITrainResumeTraining

        ' Steps by calendar days, not trade dates, and nNewTradeDays counts days since the day
        ' after the last data. Monthly example: last data 10 April gives index 20 on 1 May, which
        ' is below 28, and index 51 on 1 June. So today 20 May resumes, while today 2 June trains
        ' fully.
        dtNewTradeDate = dtLastData.AddDays(1)
        While dtNewTradeDate.Date <= dtToday.Date
            Select Case moLongNN.DynamicStep
                Case CNeuralNetwork.enuDynamicStepType.enuDaily
                    bCalc = True
                Case CNeuralNetwork.enuDynamicStepType.enuWeekly
                    ' Weekly needs at least 7 elapsed days and a Sunday. Yearly needs 365 days and
                    ' 1 January.
                    bCalc = (nNewTradeDays >= 7 AndAlso dtNewTradeDate.DayOfWeek = DayOfWeek.Sunday)
                Case CNeuralNetwork.enuDynamicStepType.enuMonthly
                    bCalc = (nNewTradeDays >= 28 AndAlso dtNewTradeDate.Day = 1)
                Case CNeuralNetwork.enuDynamicStepType.enuQuarterly
                    bCalc = (nNewTradeDays >= 28 AndAlso dtNewTradeDate.Day = 1) _
                             And (dtNewTradeDate.Month = 1 Or dtNewTradeDate.Month = 4 Or dtNewTradeDate.Month = 7 Or dtNewTradeDate.Month = 10)
                Case CNeuralNetwork.enuDynamicStepType.enuBiyearly
                    bCalc = (nNewTradeDays >= 28 AndAlso dtNewTradeDate.Day = 1) _
                             And (dtNewTradeDate.Month = 1 Or dtNewTradeDate.Month = 7)
                Case CNeuralNetwork.enuDynamicStepType.enuYearly
                    bCalc = (nNewTradeDays >= 365 AndAlso dtNewTradeDate.DayOfYear = 1)
            End Select
            If bCalc Then
                Return ZenveLor.enuAITrain.enuAITrainFull
            End If
            dtNewTradeDate = dtNewTradeDate.AddDays(1)
            nNewTradeDays = nNewTradeDays + 1
        End While

        Return ZenveLor.enuAITrain.enuAITrainResumeTraining

    End Function

    ''' <summary>
    ''' Loads both master networks' settings from the INI before the per-combination networks are
    ''' built from the database.
    ''' </summary>
    Private Sub InitializeNetworksFromDB(ByVal oIni As VelnoMex.CIni)

        Call LoadINISettings(moLongNN, oIni, True)
        Call LoadINISettings(moShortNN, oIni, False)
        Call LoadNetworksFromDB(oIni)

    End Sub

    ''' <summary>
    ''' Rebuilds matNN from trained networks stored in the database, one entry per date x symbol x
    ''' individual combination. A dimension counts only when Dynamic, not Global, or Cluster is set
    ''' on moLongNN and trained nets of that type exist. Entries are filled date, then symbol, then
    ''' individual, so an entry's index is (date x nSymbolLen + symbol) x nIndividualLen +
    ''' individual. For example, with 3 dates, 2 symbols and 1 individual, 6 entries exist, and date
    ''' 1 with symbol 0 is index 2.
    ''' </summary>
    Public Sub LoadNetworksFromDB(ByVal oIni As VelnoMex.CIni)

        Dim sErr As String = String.Empty

        Dim dtEndDataCollection() As Date
        Dim dtWihL() As DataTable
        Dim dtWihS() As DataTable
        Dim nIndividual() As Integer
        Dim sSymbol() As String
        Dim bDates As Boolean
        Dim bIndividuals As Boolean
        Dim bTrainLDates As Boolean
        Dim bTrainSDates As Boolean
        Dim bTrainLSymbol As Boolean
        Dim bTrainSSymbol As Boolean
        Dim bTrainLIndividual As Boolean
        Dim bTrainSIndividual As Boolean
        Dim bSymbols As Boolean
        Dim dt As Date
        Dim dtLongWhiL As DataTable
        Dim dtLongGridL As DataTable
        Dim dtLongWhhL As DataTable
        Dim dtLongWhoL As DataTable
        Dim dtLongCertaintyL As DataTable
        Dim dtLongWeightsL As DataTable
        Dim dtShortWihS As DataTable
        Dim dtShortGridS As DataTable
        Dim dtShortWhhS As DataTable
        Dim dtShortWhoS As DataTable
        Dim dtShortCertaintyS As DataTable
        Dim dtShortWeightsS As DataTable
        Dim nDatesLen As Integer
        Dim nSymbolLen As Integer
        Dim nIndividualLen As Integer
        Dim nDates As Integer
        Dim nSymbol As Integer
        Dim nIndividuals As Integer
        Dim nChromos As Integer
        Dim oConn As VelnoMex.CADOConnection = Nothing
        Dim sSymbolN As String

        Try
            ' Each dimension starts at length 1, so an unused dimension gives a single loop pass
            ' and does not zero the array size.
            nDatesLen = 1
            nSymbolLen = 1
            nIndividualLen = 1

            oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
            oConn.Open()

            Call moLongNN.CheckNetworkExistance(oConn, msUniqueID, bTrainLDates, bTrainSDates, bTrainLSymbol, bTrainSSymbol, bTrainLIndividual, bTrainSIndividual)
            ' Nothing is loaded unless date or symbol networks exist for a side. The individual
            ' flags are not part of this test. Exit Sub still runs the Finally block.
            If Not (bTrainLDates Or bTrainSDates Or bTrainLSymbol Or bTrainSSymbol) Then
                Exit Sub
            End If

            If moLongNN.Dynamic Then
                bDates = moLongNN.GetTrainedNets(oConn, msUniqueID, CNeuralNetwork.enuNetworkType.enuDate, Nothing, dtEndDataCollection, Nothing)
                If bDates Then
                    nDatesLen = dtEndDataCollection.Length
                End If
            End If

            If Not moLongNN.Global Then
                bSymbols = moLongNN.GetTrainedNets(oConn, msUniqueID, CNeuralNetwork.enuNetworkType.enuSymbol, sSymbol, Nothing, Nothing)
                If bSymbols Then
                    nSymbolLen = sSymbol.Length
                End If
            End If

            If moLongNN.Cluster Then
                bIndividuals = moLongNN.GetTrainedNets(oConn, msUniqueID, CNeuralNetwork.enuNetworkType.enuIndividual, Nothing, Nothing, nIndividual)
                If bIndividuals Then
                    nIndividualLen = nIndividual.Length
                End If
            End If

            If bTrainLDates Or bTrainLSymbol Then
                ' A failed table load exits before matNN is resized, so any previous networks are
                ' kept.
                If Not moLongNN.LoadDataTables(oConn, True, msUniqueID, dtLongWhiL, dtLongGridL, dtLongWhhL, dtLongWhoL, dtLongCertaintyL, dtWihL, dtLongWeightsL) Then Exit Sub
            End If

            If bTrainSDates Or bTrainSSymbol Then
                If Not moShortNN.LoadDataTables(oConn, False, msUniqueID, dtShortWihS, dtShortGridS, dtShortWhhS, dtShortWhoS, dtShortCertaintyS, dtWihS, dtShortWeightsS) Then Exit Sub
            End If

            ReDim matNN(nDatesLen * nSymbolLen * nIndividualLen - 1)

            For nDates = 0 To nDatesLen - 1
                ' When a dimension is unused, dt keeps its default Date value and sSymbolN stays
                ' Nothing for every entry.
                If bDates Then dt = dtEndDataCollection(nDates)
                For nSymbol = 0 To nSymbolLen - 1
                    If bSymbols Then sSymbolN = sSymbol(nSymbol)
                    For nIndividuals = 0 To nIndividualLen - 1
                        matNN(nChromos) = New CDynamicClusterNetwork

                        If bTrainLDates Or bTrainLSymbol Then
                            matNN(nChromos).LongNeuralNetwork = New VTNeuralNetworkSolver110.CNeuralNetwork
                            ' Each loaded network reads its side's settings from the INI before
                            ' LoadNetwork fills it. The loop counter nIndividuals, not a value
                            ' from nIndividual, is passed as the individual.
                            Call LoadINISettings(matNN(nChromos).LongNeuralNetwork, oIni, True)
                            matNN(nChromos).TrainedLong = matNN(nChromos).LongNeuralNetwork.LoadNetwork(dtLongWhiL, dtLongGridL, dtLongWhhL, dtLongWhoL, dtWihL, dtLongWeightsL, sSymbolN, dt, nIndividuals)
                        End If

                        If bTrainSDates Or bTrainSSymbol Then
                            matNN(nChromos).ShortNeuralNetwork = New VTNeuralNetworkSolver110.CNeuralNetwork
                            Call LoadINISettings(matNN(nChromos).ShortNeuralNetwork, oIni, False)
                            matNN(nChromos).TrainedShort = matNN(nChromos).ShortNeuralNetwork.LoadNetwork(dtShortWihS, dtShortGridS, dtShortWhhS, dtShortWhoS, dtWihS, dtShortWeightsS, sSymbolN, dt, nIndividuals)
                        End If

                        matNN(nChromos).Individual = nIndividuals
                        matNN(nChromos).Symbol = sSymbolN
                        matNN(nChromos).EndDataCollection = dt
                        nChromos = nChromos + 1
                    Next
                Next
            Next

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErr)
            ' Only exceptions accepted by the filter are caught here. The filter also writes
            ' native exception details into sErr, which are logged after the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        Finally
            ' Closes and disposes the connection on every exit path, including the early Exit Sub
            ' returns.
            If oConn IsNot Nothing Then
                oConn.Close()
                oConn.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Prepares a collection run. It reloads the stops from the INI and deletes stored results when
    ''' collection is off. It then counts both sample tables and resets the training date range when
    ''' both are empty.
    ''' </summary>
    Private Sub InitializeDataCollection()

        Dim oIni As VelnoMex.CIni

        oIni = New VelnoMex.CIni(msStrategyPath, msUniqueID)
        Call InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, True)
        ' The INI object is needed only for InitStops and is disposed straight away.
        oIni.Dispose()
        oIni = Nothing

        If mbCollect = False Then
            VTNeuralNetworkSolver110.CNeuralNetwork.DeleteResults(msStrategyPath, msUniqueID, moLongNN.Dynamic)
        End If

        CountSamples(True, mnLongSamples)
        CountSamples(False, mnShortSamples)
        ' Sets an inverted range (start Today, end 1970). The min/max updates in
        ' PerformDataCollection then take the first real dates, and InitializeDynamicBoundaries
        ' returns early until start is before end.
        If mnLongSamples = 0 And mnShortSamples = 0 Then
            mdTrainDateStart = Today
            mdTrainDateEnd = #1/1/1970#
        End If

    End Sub

    ''' <summary>
    ''' Creates missing sample tables, collects data, then widens the training date range and
    ''' rebuilds the dynamic boundaries from it. Boundaries come last because they read the updated
    ''' dates.
    ''' </summary>
    Private Sub PerformDataCollection(ByVal oDP As ZenveLor.CNSDPBase, _
                                      ByVal lStartRec As Integer, _
                                      ByVal lNumRec As Integer, _
                                      ByVal tSettings As ZenveLor.TypeAnalyzeSettings, _
                                      ByVal oSymbol As ZenveLor.INSSymbol, _
                                      ByVal oResult As ZenveLor.CVotingResultBase, _
                                      ByVal oSignals As ZenveLor.CVotingSignalsBase)

        Dim nTrainingLen As Integer
        Dim nTrainStart As Integer

        'Initialize data collection
        If CountSamples(True, mnLongSamples) Then 'when training from database the whole data table is dropped and this way we mean to save time
            CreateDataTable(CountInputs(mcolInputs, True), True)
        End If
        If CountSamples(False, mnShortSamples) Then 'when training from database the whole data table is dropped and this way we mean to save time
            CreateDataTable(CountInputs(mcolInputs, False), False)
        End If

        Call CollectData(oDP, oSymbol, lStartRec, lNumRec, tSettings, oSignals, oResult)

        'Initialize dynamic training period
        GetTrainingPeriod(False, Nothing, moLongNN, Nothing, oDP, lStartRec, lNumRec, tSettings, moLongNN.WarmUp, nTrainStart, nTrainingLen)
        ' Dynamic training widens the range to the dates of bar 0 and bar lNumRec - 1. Other modes
        ' use the window from GetTrainingPeriod: with nTrainStart 100 and nTrainingLen 50, the
        ' dates of bars 100 and 149 are used.
        If moLongNN.Dynamic Then
            If oDP.Date(0) < mdTrainDateStart Then mdTrainDateStart = oDP.Date(0)
            If lNumRec > 0 AndAlso oDP.Date(lNumRec - 1) > mdTrainDateEnd Then mdTrainDateEnd = oDP.Date(lNumRec - 1)
        Else
            ' The bounds checks skip an update when the training start lies past the last bar or
            ' the training length is zero.
            If nTrainStart < oDP.NumRec AndAlso oDP.Date(nTrainStart) < mdTrainDateStart Then mdTrainDateStart = oDP.Date(nTrainStart)
            If nTrainingLen > 0 AndAlso oDP.Date(nTrainStart + nTrainingLen - 1) > mdTrainDateEnd Then mdTrainDateEnd = oDP.Date(nTrainStart + nTrainingLen - 1)
        End If
        InitializeDynamicBoundaries(oDP)

    End Sub

End Class
