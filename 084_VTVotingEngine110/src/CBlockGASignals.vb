' Moves the block's settings between memory and the strategy database. Gene and filter definitions
' are DataTables mirrored to the block's tables; everything else, bin edges included, lives in its
' CIni section, written by SaveINISettings and read by ApplySettings. The passes share state
' through fields: CollectSamples appends rows to a side's samples table, and Train turns them into
' bin edges and into the parallel arrays moGA_Fitness reads during PerformTraining. ScoreSide and
' DoVoteProbe bin records with the stored edges and match them against the saved rules. Tables
' must be loaded before ApplySettings runs, and SetupGA must point the GA at this block before any
' GA call.
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Runtime.Serialization
Imports ZenveLor
Imports ZenveLor.modMain
Imports VelnoMex
Imports VelnoMex.modAITypes
Imports VTGeneticAlgorithmSolver110

''' <summary>
''' The GA Signals block (ARM3): a genetic algorithm (105's CGeneticAlgorithm) learns rules over
''' the block's genes (inputs) that pick the profitable ones among the strategy's voted signals,
''' and the block then signals where a learned rule matches.
'''
''' Passes (tSettings.nPass), as the other AI blocks of the strategy run them:
''' - CollectDataInitialize drops the samples when the GA is to be run afresh (ReRun) ;
''' - CollectData stores, for each voted signal of a symbol inside the training period that passes
'''   the symbol filter and the data filters, a sample: its gene values and the trade it made
'''   (the target stop or trade plan of the block: return in percent, bars held, signal to noise,
'''   excursion, Wilders' risk) in [ID_Data-L] or [ID_Data-S];
''' - Train cuts each gene's values into Discretization bins of equal sample counts (the bin
'''   edges are kept with the settings) and runs PerformTraining per side; the Fitness event is
'''   answered from the samples a rule matches (a rule matches a sample when every gene it cares
'''   about is in the rule's bin). A dynamic GA is trained once per window (DynamicStep: day,
'''   week, month, quarter, half year, year) on the samples before the window's end;
''' - Analyze scores each record: the KB rules of the side that pass the canned lookup (and the
'''   disabled genes) and match the record's bins. With Statistic -1 the score is the number of
'''   matching rules; with 0 to 10 it is that statistic of the matching rules (Calculation 0: the
'''   best, 1: the average), scaled by the 10^n 012's GA Value indicator divides by. With a signals
'''   object the vote line gets a long (short) signal where only the long (short) side scores.
''' The block is licensed with ARM3 (goSecurity.AuthorizedARM3*), as the strategy editor offers it.
''' </summary>
<Serializable()> Public Class CBlockGASignals
    Inherits CStrategyBlockBase
    Implements ISerializable
    Implements IDisposable

#Region "Types"

    ''' <summary>
    ''' Indexes matCannedSettings and is stored as General/CannedSetting. LoadRules filters the KB
    ''' with the entry of the chosen level.
    ''' </summary>
    Public Enum enuCannedAccuracy
        enuCustom = 0
        enuLow = 1
        enuMedium = 2
        enuHigh = 3
    End Enum

    ''' <summary>
    ''' Stored as SymbolFilter/Filter as an integer. PassesSymbolFilter treats any value other than
    ''' the list and the group as All.
    ''' </summary>
    Public Enum enuSymbolFilter
        enuSymbolFilterAll = 0
        enuSymbolFilterCommodityGroup = 1
        enuSymbolFilterSymbolList = 2
    End Enum

    ''' <summary>The symbols the block signals for: all, a commodity group, or a list.</summary>
    Public Structure TypeSymbolFilter
        Public nFilter As enuSymbolFilter
        Public sCommodityGroup As String
        ''' <summary>
        ''' Saved joined with commas and split back on load, where nNumCommodities is set to the
        ''' array's length.
        ''' </summary>
        Public asCommodities() As String
        Public nNumCommodities As Integer
    End Structure

#End Region

#Region "Data"

    ''' <summary>
    ''' Each table name is the block's unique ID followed by one of these suffixes, so several
    ''' blocks can keep their tables in one strategy database.
    ''' </summary>
    Private Const GENES_TABLE As String = "_GAGenes"
    Private Const GENEPARAMS_TABLE As String = "_SystemParams"
    Private Const FILTERS_TABLE As String = "_DataFilters"
    Private Const FILTERPARAMS_TABLE As String = "_FilterParams"
    ''' <summary>
    ''' Scores are Short, so every score is clamped to this, the largest Short value, 32767.
    ''' </summary>
    Private Const MAX_SCORE As Single = Short.MaxValue

    ''' <summary>The decimals each Statistic is scaled by (012 CIndicatorGAValue reads them so).</summary>
    Private Shared ReadOnly manStatisticDecimals() As Integer = {3, 2, 2, 2, 5, 5, 2, 2, 0, 0, 3}
    ''' <summary>
    ''' Column names of the rule statistics in the KB rules table. The Statistic setting indexes
    ''' this array, and manStatisticDecimals pairs with it by index: Fitness with 3 decimals, Hits
    ''' with 0.
    ''' </summary>
    Private Shared ReadOnly masStatisticColumns() As String = {"Fitness", "Profit", "HitRate", "APR", "SNR", "StDeviation", "Excursion", "WildersRisk", "Hits", "ActiveGenes", "AvgBarsInTrade"}

    ''' <summary>
    ''' The strategy database the GA tables live in. SaveSettings moves it to the path last saved
    ''' to.
    ''' </summary>
    Private msStrategyPath As String = ""
    ''' <summary>
    ''' Prefix of the block's VBA scripts: genes are uploaded through the scripts named with it plus
    ''' Gene, data filters with it plus Filter.
    ''' </summary>
    Private msVBARootName As String = ""
    ''' <summary>
    ''' Genes and data filters as TypeInput items, 1-based. Their positions are the first index of
    ''' the arrays UploadData fills.
    ''' </summary>
    Private mcolGenes As New Collection
    Private mcolDataFilters As New Collection
    ''' <summary>
    ''' In-memory copies of the four input tables. InitInputs builds the collections from them, and
    ''' UpdateAIDataTables writes the collections back after the dialog.
    ''' </summary>
    Private mdtGenes As DataTable
    Private mdtGeneParams As DataTable
    Private mdtFilters As DataTable
    Private mdtFilterParams As DataTable
    ''' <summary>
    ''' Timeframes set by SetTimeFrames, keyed and ordered by CPeriod, and passed to every
    ''' UploadData call.
    ''' </summary>
    Private mcolTimeframes As SortedList

    ''' <summary>
    ''' Declared WithEvents so that moGA_Fitness answers the GA's Fitness event while
    ''' PerformTraining runs.
    ''' </summary>
    Private WithEvents moGA As New CGeneticAlgorithm
    ''' <summary>
    ''' The target stops. InitStops sets these, moStops, moTradePlans and mbTradePlan from the
    ''' settings, and GetTargetOrders then takes the trade that becomes a sample's target from them.
    ''' </summary>
    Private moStopNBar As CStopBase
    Private moStopNPP As CStopBase
    Private moStops As CBlockStops
    Private moTradePlans As CBlockTradePlans
    Private mbTradePlan As Boolean

    ''' <summary>
    ''' Index into matCannedSettings, from 0 (Custom) to 3 (High).
    ''' </summary>
    Private mnCannedSetting As enuCannedAccuracy = enuCannedAccuracy.enuMedium
    ''' <summary>
    ''' Four entries, 0 to 3, one per enuCannedAccuracy value.
    ''' </summary>
    Private matCannedSettings(3) As CGeneticAlgorithm.TypeGALookup
    Private mtSymbolFilter As TypeSymbolFilter
    Private msVBATargetLong As String = ""
    Private msVBATargetShort As String = ""
    Private mdSelectedDate As Date
    ''' <summary>
    ''' The default of -1 makes the score the number of matching rules.
    ''' </summary>
    Private mnStatistic As Integer = -1
    Private mnCalculation As Integer

    ''' <summary>Bin edges per side and gene (side genes numbered from 0): Discretization - 1 ascending values.</summary>
    Private mafBinEdgesLong()() As Single
    ''' <summary>
    ''' Nothing until Train or ApplySettings sets it; while it is Nothing, ScoreSide scores nothing
    ''' for that side.
    ''' </summary>
    Private mafBinEdgesShort()() As Single

    ' The samples of the side being trained, for the Fitness event.
    Private manTrainBins()() As Integer
    ''' <summary>
    ''' Parallel to manTrainBins: index n of every training array is the same sample, filled by
    ''' LoadTrainingSamples.
    ''' </summary>
    Private mafTrainTarget() As Single
    Private manTrainBars() As Integer
    Private mafTrainSNR() As Single
    Private mafTrainExcursion() As Single
    Private mafTrainWilders() As Single

#End Region

#Region "Construction"

    ''' <summary>
    ''' Runs before any settings are applied. The deserialization constructor calls it first, so the
    ''' GA, the canned levels and both stops exist when ApplySettings reads into them.
    ''' </summary>
    Public Sub New()
        moGA.Name = "GA Signals"
        InitCannedSettings()
        moStopNBar = New VTStops110.CStops_NBar()
        moStopNPP = New VTStops110.CStops_NextPivotPoint()
        mcolTimeframes = New SortedList(New CPeriod)
        mtSymbolFilter.sCommodityGroup = ""
    End Sub

    ''' <summary>
    ''' Reads back what GetObjectData writes, under the same keys. The tables are set before
    ''' ApplySettings because it rebuilds the genes and filters from them. ApplySettings gets
    ''' bInitStops False here, where LoadSettings passes True, and the copy is marked dirty with a
    ''' new settings date so its next save stores everything.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        Me.New()
        Dim oIni As CIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)
        mdtGenes = CType(oData.GetValue("dtGenes", GetType(DataTable)), DataTable)
        mdtGeneParams = CType(oData.GetValue("dtGeneParams", GetType(DataTable)), DataTable)
        mdtFilters = CType(oData.GetValue("dtFilters", GetType(DataTable)), DataTable)
        mdtFilterParams = CType(oData.GetValue("dtFilterParams", GetType(DataTable)), DataTable)
        msStrategyPath = oData.GetString("sPath")
        ApplySettings(oIni, False)
        mbDirty = True
        mdSettingsDate = Now
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
    Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
        ' The settings travel as a CIni built without a path. EnsureInputTables runs first so that
        ' no table added to the stream is Nothing.
        Dim oIni As New CIni
        SaveINISettings(oIni)
        EnsureInputTables()
        oData.AddValue("oIni", oIni, GetType(CIni))
        oData.AddValue("dtGenes", mdtGenes, GetType(DataTable))
        oData.AddValue("dtGeneParams", mdtGeneParams, GetType(DataTable))
        oData.AddValue("dtFilters", mdtFilters, GetType(DataTable))
        oData.AddValue("dtFilterParams", mdtFilterParams, GetType(DataTable))
        ' If() turns a Nothing path into an empty string, which the constructor reads back with
        ' GetString.
        oData.AddValue("sPath", If(msStrategyPath, ""))
    End Sub

    ''' <summary>
    ''' Drops the bins and targets of the training samples and the references to the stops and trade
    ''' plans; the GA, the tables and the settings stay.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        manTrainBins = Nothing
        mafTrainTarget = Nothing
        moStops = Nothing
        moTradePlans = Nothing
    End Sub

    ''' <summary>
    ''' The three canned levels ask for more of a rule from Low to High; Custom starts like
    ''' Medium.
    ''' </summary>
    Private Sub InitCannedSettings()
        ' Every level keeps MinHits and MinHitRate enabled, with the PPT metric and 10 desired
        ' signals; only the two minimums differ. Low asks for 5 hits at 50 percent, High for 20 at
        ' 65, and Medium and Custom for 10 at 55. ApplySettings later overwrites all four levels
        ' from the saved Canned0 to Canned3 sections.
        For n As Integer = 0 To 3
            With matCannedSettings(n)
                .EnableMinHits = True
                .EnableMinHitRate = True
                .AutomaticMetric = CGeneticAlgorithm.enuGALookupType.enuPPT
                .DesiredSignals = 10
                Select Case CType(n, enuCannedAccuracy)
                    Case enuCannedAccuracy.enuLow
                        .MinHits = 5 : .MinHitRate = 50
                    Case enuCannedAccuracy.enuHigh
                        .MinHits = 20 : .MinHitRate = 65
                    Case Else
                        .MinHits = 10 : .MinHitRate = 55
                End Select
            End With
        Next
    End Sub

#End Region

#Region "Properties"

    Public Overrides Function Name() As String
        Return "GA Signals"
    End Function

    Public Overrides Function Description() As String
        Dim bLong, bShort, bSamples As Boolean

        ' Without genes the block is unconfigured. Trained shows only when the strategy file
        ' exists and CheckKBs finds a KB for a side; otherwise bLong and bShort stay False and Not
        ' Trained shows.
        If mcolGenes Is Nothing OrElse mcolGenes.Count = 0 Then Return TL("Not Configured")
        If msStrategyPath.Length > 0 AndAlso File.Exists(msStrategyPath) Then
            SetupGA()
            moGA.CheckKBs(bLong, bShort, bSamples)
        End If
        Return TL(IIf(bLong Or bShort, "Trained", "Not Trained")) & vbNewLine & TL("%1 Genes", mcolGenes.Count)
    End Function

    Public Overrides Function LongDescription() As String
        Return TL("Generates signals with the rules a genetic algorithm learned from the strategy's signals")
    End Function

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The block draws nothing of its own and has no tracks, which is why Plot and ClickTrack below
    ''' are empty.
    ''' </summary>
    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The block's output is the vote line and the scores that Score sets.
    ''' </summary>
    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Trainable() As enuAITrain
        Get
            ' Training is offered only when there are genes to learn from.
            If mcolGenes Is Nothing OrElse mcolGenes.Count = 0 Then Return enuAITrain.enuAITrainNone
            Return enuAITrain.enuAITrainFull
        End Get
    End Property

    ''' <summary>-1: the number of matching rules; 0 to 10: a rule statistic (see masStatisticColumns).</summary>
    Public Property Statistic() As Integer
        Get
            Return mnStatistic
        End Get
        Set(ByVal Value As Integer)
            mnStatistic = Value
        End Set
    End Property

    ''' <summary>How the Statistic of several matching rules is combined: 0 the best, 1 the average.</summary>
    Public Property Calculation() As Integer
        Get
            Return mnCalculation
        End Get
        Set(ByVal Value As Integer)
            mnCalculation = Value
        End Set
    End Property

    ''' <summary>Clears the trained state in memory (the strategy reruns the GA from new samples).</summary>
    Public Sub ResetGAData()
        ' Clears memory only. The edges saved in the CIni stay until SaveINISettings or Train
        ' writes new ones, and ApplySettings reads them back on the next load.
        mafBinEdgesLong = Nothing
        mafBinEdgesShort = Nothing
        manTrainBins = Nothing
        mafTrainTarget = Nothing
    End Sub

#End Region

#Region "Settings"

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String)
        ' The overload without a DAO database or an open connection, so the path is the strategy
        ' file itself.
        LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
    End Sub

    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As DAO.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Dim sNativeInfo As String = String.Empty

        Try
            ' A given DAO database decides the path through its Name, which the CIni and the table
            ' reads then use.
            msStrategyPath = If(oDB Is Nothing, sStrategyPath, oDB.Name)
            Dim sStrategyName As String = Path.GetFileNameWithoutExtension(msStrategyPath)
            ' The root holds the strategy name and the block's unique ID; Gene or Filter is
            ' appended to it for the scripts that UploadData runs.
            msVBARootName = VTVBA110.CIDE.ScriptNameFix(sStrategyName & "_" & msUniqueID & "_")
            If goProcess IsNot Nothing Then goProcess.ProcessMajor = TL("Loading: %1: %2", sStrategyName, msUniqueID)

            ' CreateInputTables runs first, so the SELECTs below find all four tables even in a
            ' strategy the block was never saved to.
            Using oConn As CADOConnection = OpenConnection(msStrategyPath, sStrategyPassWord, oADOConn)
                CreateInputTables(oConn)
                UpdateMeasurements(oConn, msUniqueID, enuAIType.enuGeneticAlgorithm, False)
                ' Ordered by Number so that the rows, and the collections InitInputs builds from
                ' them, keep gene order. Parameter rows are also ordered by Parameter.
                mdtGenes = oConn.GetDataTable("SELECT * FROM [" & msUniqueID & GENES_TABLE & "] ORDER BY Number ASC", msUniqueID & GENES_TABLE)
                mdtGeneParams = oConn.GetDataTable("SELECT * FROM [" & msUniqueID & GENEPARAMS_TABLE & "] ORDER BY Number ASC, Parameter ASC", msUniqueID & GENEPARAMS_TABLE)
                mdtFilters = oConn.GetDataTable("SELECT * FROM [" & msUniqueID & FILTERS_TABLE & "] ORDER BY Number ASC", msUniqueID & FILTERS_TABLE)
                mdtFilterParams = oConn.GetDataTable("SELECT * FROM [" & msUniqueID & FILTERPARAMS_TABLE & "] ORDER BY Number ASC, Parameter ASC", msUniqueID & FILTERPARAMS_TABLE)
            End Using

            Dim oIni As New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)
            ' True lets InitStops set up the stops from the strategy.
            ApplySettings(oIni, True)
            ' The 1970 default means no SettingsDate was stored. The load stamps the current time
            ' and writes it back at once.
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If
            oIni.Dispose()

            ' The loaded state now matches the stored one.
            mbDirty = False
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try
            If goProcess IsNot Nothing Then goProcess.ProcessMajor = TL("Saving: %1: %2", Path.GetFileNameWithoutExtension(sPath), msUniqueID)
            ' Only changed settings get a new date; an unchanged block keeps the date it was
            ' loaded with.
            If mbDirty Then mdSettingsDate = Now

            ' Tables are created in the target when missing, then each is emptied and refilled
            ' from memory, so rows removed in the dialog disappear from the database too.
            EnsureInputTables()
            Using oConn As CADOConnection = OpenConnection(sPath, "", Nothing)
                CreateInputTables(oConn)
                ReplaceRows(oConn, msUniqueID & GENES_TABLE, mdtGenes, "Number ASC")
                ReplaceRows(oConn, msUniqueID & GENEPARAMS_TABLE, mdtGeneParams, "Number ASC, Parameter ASC")
                ReplaceRows(oConn, msUniqueID & FILTERS_TABLE, mdtFilters, "Number ASC")
                ReplaceRows(oConn, msUniqueID & FILTERPARAMS_TABLE, mdtFilterParams, "Number ASC, Parameter ASC")
            End Using

            ' Saved elsewhere (Save As): the samples and the KB go with the block.
            If bReSave AndAlso msStrategyPath.Length > 0 AndAlso String.Compare(Path.GetFullPath(sPath), Path.GetFullPath(msStrategyPath), True) <> 0 AndAlso File.Exists(msStrategyPath) Then
                ' Any copy already in the target is dropped first. Then the sample, rule and info
                ' tables of both sides are copied from the old database. The full-path comparison
                ' above ignores case, so the same file under another spelling is not copied onto
                ' itself.
                Using oConn As CADOConnection = OpenConnection(sPath, "", Nothing)
                    For Each sSuffix As String In New String() {"_Data-L", "_Data-S", "_Rules-L", "_Rules-S", "_Info-L", "_Info-S"}
                        If oConn.TableExists(msUniqueID & sSuffix) Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & sSuffix & "]")
                        oConn.CopyTable(msStrategyPath, msUniqueID & sSuffix, msUniqueID & sSuffix)
                    Next
                End Using
            End If

            ' The settings go to the new path's CIni section after the tables are written.
            Dim oIni As New CIni(sPath, msUniqueID)
            SaveINISettings(oIni)
            oIni.Dispose()

            ' From here on the GA and the passes work on the database just saved to.
            msStrategyPath = sPath
            mbDirty = False
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Dim sNativeInfo As String = String.Empty

        Try
            Using oConn As CADOConnection = OpenConnection(sPath, "", Nothing)
                ' The empty suffix stands for the table named by the ID alone. The list covers the
                ' input tables and the GA's sample, rule and info tables of both sides.
                For Each sSuffix As String In New String() {"", GENES_TABLE, GENEPARAMS_TABLE, FILTERS_TABLE, FILTERPARAMS_TABLE, "_Data-L", "_Data-S", "_Rules-L", "_Rules-S", "_Info-L", "_Info-S"}
                    If oConn.TableExists(msUniqueID & sSuffix) Then oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID.Replace("]", "]]") & sSuffix & "]")
                Next
            End Using
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    Friend Sub SaveINISettings(ByVal oIni As CIni)
        ' Section and key names must stay identical to those ApplySettings reads; a key renamed on
        ' one side only falls back to its default on the other.
        oIni.SaveData("General", "SettingsDate", mdSettingsDate)
        oIni.SaveData("General", "CannedSetting", CInt(mnCannedSetting))
        oIni.SaveData("General", "SelectedDate", mdSelectedDate)
        oIni.SaveData("Settings", "VBATargetLong", If(msVBATargetLong, ""))
        oIni.SaveData("Settings", "VBATargetShort", If(msVBATargetShort, ""))

        oIni.SaveData("SymbolFilter", "Filter", CInt(mtSymbolFilter.nFilter))
        oIni.SaveData("SymbolFilter", "CommodityGroup", If(mtSymbolFilter.sCommodityGroup, ""))
        ' Joined with commas, so a symbol that holds a comma would come back as two symbols on
        ' load.
        oIni.SaveData("SymbolFilter", "Symbols", If(mtSymbolFilter.asCommodities Is Nothing, "", String.Join(",", mtSymbolFilter.asCommodities)))

        ' Canned0 to Canned3 follow the enuCannedAccuracy values.
        For n As Integer = 0 To 3
            SaveLookup(oIni, "Canned" & n, matCannedSettings(n))
        Next

        With moGA
            oIni.SaveData("GA", "Automatic", .Automatic)
            oIni.SaveData("GA", "RunFor", CInt(.RunFor))
            oIni.SaveData("GA", "ReRun", .ReRun)
            oIni.SaveData("GA", "Dynamic", .Dynamic)
            oIni.SaveData("GA", "DynamicStep", .DynamicStep)
            oIni.SaveData("GA", "DataPeriod", .DataPeriod)
            oIni.SaveData("GA", "LastDate", .LastDate)
            oIni.SaveData("GA", "BarsPriorTo", .BarsPriorTo)
            oIni.SaveData("GA", "Reinitialize", .Reinitialize)
            ' Short GA properties are stored as Integer and narrowed back with CShort on load.
            oIni.SaveData("GA", "PopulationSize", CInt(.PopulationSize))
            oIni.SaveData("GA", "MutationRate", CInt(.MutationRate))
            oIni.SaveData("GA", "Iterations", .Iterations)
            oIni.SaveData("GA", "NoOfRules", CInt(.NoOfRules))
            oIni.SaveData("GA", "Discretization", CInt(.Discretization))
            oIni.SaveData("GA", "DontCare", .DontCare)
            oIni.SaveData("GA", "FitnessType", CInt(.FitnessType))
            oIni.SaveData("GA", "Manual", .Manual)
            oIni.SaveData("GA", "FilterRuleNumberEnabled", .FilterRuleNumberEnabled)
            oIni.SaveData("GA", "FilterRuleNumber", .FilterRuleNumber)
            oIni.SaveData("GA", "MinNumActiveGenes", CInt(.ConstraintMinNumActiveGenes))
            oIni.SaveData("GA", "MinProfitEnabled", .ConstraintMinProfitEnabled)
            oIni.SaveData("GA", "MinProfit", .ConstraintMinProfit)
            oIni.SaveData("GA", "MinAPREnabled", .ConstraintMinAPREnabled)
            oIni.SaveData("GA", "MinAPR", .ConstraintMinAPR)
            oIni.SaveData("GA", "MinHitsEnabled", .ConstraintMinHitsEnabled)
            oIni.SaveData("GA", "MinHits", .ConstraintMinHits)
            oIni.SaveData("GA", "MinHitRateEnabled", .ConstraintMinHitRateEnabled)
            oIni.SaveData("GA", "MinHitRate", .ConstraintMinHitRate)
            oIni.SaveData("GA", "MinHRProfit", .ConstraintMinHRProfit)
            oIni.SaveData("GA", "MinUniquenessEnabled", .ConstraintMinUniquenessEnabled)
            oIni.SaveData("GA", "MinUniqueness", .ConstraintMinUniqueness)
        End With

        ' The edges of both sides are saved with the settings, so a reloaded block bins records
        ' the way its training did.
        oIni.SaveData("Bins", "Long", EdgesToText(mafBinEdgesLong))
        oIni.SaveData("Bins", "Short", EdgesToText(mafBinEdgesShort))

        ' Each stop saves its own settings through SaveStop; a missing stop is skipped.
        If moStopNBar IsNot Nothing Then SaveStop(oIni, moStopNBar)
        If moStopNPP IsNot Nothing Then SaveStop(oIni, moStopNPP)
    End Sub

    Private Sub ApplySettings(ByVal oIni As CIni, ByVal bInitStops As Boolean)
        ' The defaults match the writer: 1970 for a never-saved date, Medium for the canned level
        ' and Date.MinValue for no selected date.
        mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
        mnCannedSetting = CType(oIni.LoadData("General", "CannedSetting", CInt(enuCannedAccuracy.enuMedium)), enuCannedAccuracy)
        mdSelectedDate = oIni.LoadData("General", "SelectedDate", Date.MinValue)
        msVBATargetLong = oIni.LoadData("Settings", "VBATargetLong", "")
        msVBATargetShort = oIni.LoadData("Settings", "VBATargetShort", "")

        mtSymbolFilter.nFilter = CType(oIni.LoadData("SymbolFilter", "Filter", 0), enuSymbolFilter)
        mtSymbolFilter.sCommodityGroup = oIni.LoadData("SymbolFilter", "CommodityGroup", "")
        Dim sSymbols As String = oIni.LoadData("SymbolFilter", "Symbols", "")
        ' Split on an empty string would give one empty symbol; the check gives an empty array
        ' instead, so an unset list matches no symbol.
        mtSymbolFilter.asCommodities = If(sSymbols.Length = 0, New String() {}, sSymbols.Split(","c))
        mtSymbolFilter.nNumCommodities = mtSymbolFilter.asCommodities.Length

        For n As Integer = 0 To 3
            LoadLookup(oIni, "Canned" & n, matCannedSettings(n))
        Next

        With moGA
            ' Every GA value falls back to its current value, so a missing key keeps what the
            ' constructor or an earlier load set.
            .Automatic = oIni.LoadData("GA", "Automatic", .Automatic)
            .RunFor = CType(oIni.LoadData("GA", "RunFor", CInt(.RunFor)), CGeneticAlgorithm.enuRunFor)
            .ReRun = oIni.LoadData("GA", "ReRun", .ReRun)
            .Dynamic = oIni.LoadData("GA", "Dynamic", .Dynamic)
            .DynamicStep = oIni.LoadData("GA", "DynamicStep", .DynamicStep)
            .DataPeriod = oIni.LoadData("GA", "DataPeriod", .DataPeriod)
            .LastDate = oIni.LoadData("GA", "LastDate", .LastDate)
            .BarsPriorTo = oIni.LoadData("GA", "BarsPriorTo", .BarsPriorTo)
            .Reinitialize = oIni.LoadData("GA", "Reinitialize", .Reinitialize)
            .PopulationSize = CShort(oIni.LoadData("GA", "PopulationSize", CInt(.PopulationSize)))
            .MutationRate = CShort(oIni.LoadData("GA", "MutationRate", CInt(.MutationRate)))
            .Iterations = oIni.LoadData("GA", "Iterations", .Iterations)
            .NoOfRules = CShort(oIni.LoadData("GA", "NoOfRules", CInt(.NoOfRules)))
            .Discretization = CShort(oIni.LoadData("GA", "Discretization", CInt(.Discretization)))
            .DontCare = oIni.LoadData("GA", "DontCare", .DontCare)
            .FitnessType = CType(oIni.LoadData("GA", "FitnessType", CInt(.FitnessType)), CGeneticAlgorithm.enuFitnessType)
            .Manual = oIni.LoadData("GA", "Manual", .Manual)
            .FilterRuleNumberEnabled = oIni.LoadData("GA", "FilterRuleNumberEnabled", .FilterRuleNumberEnabled)
            .FilterRuleNumber = oIni.LoadData("GA", "FilterRuleNumber", .FilterRuleNumber)
            .ConstraintMinNumActiveGenes = CShort(oIni.LoadData("GA", "MinNumActiveGenes", CInt(.ConstraintMinNumActiveGenes)))
            .ConstraintMinProfitEnabled = oIni.LoadData("GA", "MinProfitEnabled", .ConstraintMinProfitEnabled)
            .ConstraintMinProfit = oIni.LoadData("GA", "MinProfit", .ConstraintMinProfit)
            .ConstraintMinAPREnabled = oIni.LoadData("GA", "MinAPREnabled", .ConstraintMinAPREnabled)
            .ConstraintMinAPR = oIni.LoadData("GA", "MinAPR", .ConstraintMinAPR)
            .ConstraintMinHitsEnabled = oIni.LoadData("GA", "MinHitsEnabled", .ConstraintMinHitsEnabled)
            .ConstraintMinHits = oIni.LoadData("GA", "MinHits", .ConstraintMinHits)
            .ConstraintMinHitRateEnabled = oIni.LoadData("GA", "MinHitRateEnabled", .ConstraintMinHitRateEnabled)
            .ConstraintMinHitRate = oIni.LoadData("GA", "MinHitRate", .ConstraintMinHitRate)
            .ConstraintMinHRProfit = oIni.LoadData("GA", "MinHRProfit", .ConstraintMinHRProfit)
            .ConstraintMinUniquenessEnabled = oIni.LoadData("GA", "MinUniquenessEnabled", .ConstraintMinUniquenessEnabled)
            .ConstraintMinUniqueness = oIni.LoadData("GA", "MinUniqueness", .ConstraintMinUniqueness)
        End With

        ' An empty or missing text gives Nothing, which leaves that side unscored until Train
        ' runs.
        mafBinEdgesLong = TextToEdges(oIni.LoadData("Bins", "Long", ""))
        mafBinEdgesShort = TextToEdges(oIni.LoadData("Bins", "Short", ""))

        ' The tables must be in place before InitInputs. EnsureInputTables supplies empty ones
        ' when none were loaded, and InitInputs then builds from those.
        EnsureInputTables()
        InitInputs(mdtGenes, mdtGeneParams, enuAIType.enuGeneticAlgorithm, False, mcolGenes)
        InitInputs(mdtFilters, mdtFilterParams, enuAIType.enuGeneticAlgorithm, True, mcolDataFilters)
        ' SetupGA needs the rebuilt gene collection to size the GA.
        SetupGA()

        InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, bInitStops)
    End Sub

    Private Shared Sub SaveLookup(ByVal oIni As CIni, ByVal sSection As String, ByVal t As CGeneticAlgorithm.TypeGALookup)
        ' Walks the structure's public fields by reflection, so each field of TypeGALookup is
        ' saved under its own name. Boolean and Integer fields keep their type; every other field
        ' is written as Single.
        For Each oField As Reflection.FieldInfo In GetType(CGeneticAlgorithm.TypeGALookup).GetFields()
            Dim oValue As Object = oField.GetValue(t)
            Select Case True
                Case TypeOf oValue Is Boolean : oIni.SaveData(sSection, oField.Name, CBool(oValue))
                Case TypeOf oValue Is Integer : oIni.SaveData(sSection, oField.Name, CInt(oValue))
                Case Else : oIni.SaveData(sSection, oField.Name, CSng(oValue))
            End Select
        Next
    End Sub

    Private Shared Sub LoadLookup(ByVal oIni As CIni, ByVal sSection As String, ByRef t As CGeneticAlgorithm.TypeGALookup)
        ' The structure is boxed once and every SetValue works on that box, because SetValue on an
        ' unboxed structure would only change a temporary copy. The box is copied back into t at
        ' the end.
        Dim oBoxed As Object = t
        For Each oField As Reflection.FieldInfo In GetType(CGeneticAlgorithm.TypeGALookup).GetFields()
            Dim oValue As Object = oField.GetValue(oBoxed)
            Select Case True
                Case TypeOf oValue Is Boolean : oField.SetValue(oBoxed, oIni.LoadData(sSection, oField.Name, CBool(oValue)))
                Case TypeOf oValue Is Integer : oField.SetValue(oBoxed, oIni.LoadData(sSection, oField.Name, CInt(oValue)))
                Case Else : oField.SetValue(oBoxed, oIni.LoadData(sSection, oField.Name, CSng(oValue)))
            End Select
        Next
        t = CType(oBoxed, CGeneticAlgorithm.TypeGALookup)
    End Sub

    Private Shared Function EdgesToText(ByVal aafEdges()() As Single) As String
        ' Genes are separated by semicolons and a gene's edges by commas, in round-trip invariant
        ' format: edges {3, 6, 8} and {1.5} give 3,6,8;1.5. Nothing gives an empty text.
        If aafEdges Is Nothing Then Return ""
        Dim asGenes(aafEdges.Length - 1) As String
        For n As Integer = 0 To aafEdges.Length - 1
            Dim asEdges(aafEdges(n).Length - 1) As String
            For k As Integer = 0 To aafEdges(n).Length - 1
                asEdges(k) = aafEdges(n)(k).ToString("R", Globalization.CultureInfo.InvariantCulture)
            Next
            asGenes(n) = String.Join(",", asEdges)
        Next
        Return String.Join(";", asGenes)
    End Function

    Private Shared Function TextToEdges(ByVal sText As String) As Single()()
        ' An empty text becomes Nothing again, the reverse of EdgesToText.
        If String.IsNullOrEmpty(sText) Then Return Nothing
        Dim asGenes() As String = sText.Split(";"c)
        Dim aafEdges(asGenes.Length - 1)() As Single
        For n As Integer = 0 To asGenes.Length - 1
            ' A gene without edges leaves an empty part between semicolons. It comes back as an
            ' empty array rather than a parse of an empty string.
            If asGenes(n).Length = 0 Then
                aafEdges(n) = New Single() {}
            Else
                aafEdges(n) = Array.ConvertAll(asGenes(n).Split(","c), Function(s As String) Single.Parse(s, Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return aafEdges
    End Function

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        ' The same dialog, without a parameter delegate.
        Return EditSettingsEx(sProfileName, sPath, Nothing, delAddBlock)
    End Function

    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As DelegateAddStrategyFinderParameter, ByVal delAddBlock As DelegateAddStrategyMakerBlock) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' Any one of the three ARM3 licences is enough to edit the block.
            If Not (goSecurity.AuthorizedARM3Stocks() Or goSecurity.AuthorizedARM3Futures() Or goSecurity.AuthorizedARM3Funds()) Then
                MsgBox(TL("You're not authorized to use the GA Signals block."), MsgBoxStyle.Exclamation, "Not Authorized")
                Return False
            End If

            ' A new path replaces the stored one. The script root is derived from the path only
            ' when LoadSettings did not set one.
            If sPath IsNot Nothing AndAlso sPath.Length > 0 Then msStrategyPath = sPath
            If msVBARootName.Length = 0 Then msVBARootName = VTVBA110.CIDE.ScriptNameFix(Path.GetFileNameWithoutExtension(msStrategyPath) & "_" & msUniqueID & "_")
            ' The dialog gets a GA that already points at this block's tables.
            SetupGA()

            Using oForm As New frmBlockGA
                oForm.BlockReadOnly = Me.BlockReadOnly
                oForm.Initialize(msStrategyPath, msUniqueID, mnCannedSetting, matCannedSettings, mtSymbolFilter, mcolGenes, mcolDataFilters, moStopNBar, moStopNPP, moGA, msVBARootName, msVBATargetLong, msVBATargetShort, mdSelectedDate)
                ' Cancel leaves every setting as it was; GetValues writes back into the fields
                ' only after OK.
                If oForm.ShowDialog() <> Windows.Forms.DialogResult.OK Then Return False
                oForm.GetValues(mnCannedSetting, matCannedSettings, mtSymbolFilter, mcolGenes, mcolDataFilters, moStopNBar, moStopNPP, moGA, msVBATargetLong, msVBATargetShort, mdSelectedDate)
            End Using

            ' After OK the GA is pointed at the block again, the input tables are rebuilt from the
            ' edited collections, and the gene scripts are saved under the root name so that
            ' UploadData finds them.
            SetupGA()
            EnsureInputTables()
            UpdateAIDataTables(mcolGenes, enuAIType.enuGeneticAlgorithm, False, mdtGenes, mdtGeneParams)
            UpdateAIDataTables(mcolDataFilters, enuAIType.enuGeneticAlgorithm, True, mdtFilters, mdtFilterParams)
            SaveInputScripts(mdtGenes, msVBATargetLong, msVBATargetShort, msVBARootName, msVBARootName & "Gene", Path.GetFileNameWithoutExtension(msStrategyPath), enuAIType.enuGeneticAlgorithm, True, True)

            ' The dialog was accepted: the settings date moves on the next save.
            mbDirty = True
            Return True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        ' Math.Max keeps the capacity at 1 when no timeframes are given. A period listed twice is
        ' kept once.
        mcolTimeframes = New SortedList(New CPeriod, Math.Max(1, CInt(nNumPCs)))
        For i As Integer = 0 To nNumPCs - 1
            Dim oPeriod As New CPeriod(anPeriodicity(i), anCompression(i))
            If Not mcolTimeframes.ContainsKey(oPeriod) Then mcolTimeframes.Add(oPeriod, oPeriod)
        Next
    End Sub

    ''' <summary>
    ''' The block offers no parameters to the optimizer, so these three overrides do nothing.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
    End Sub

    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
    End Sub

#End Region

#Region "Analysis"

    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Nothing is done without data, without genes, or without an ARM3 licence for the
            ' symbol's type.
            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Exit Sub
            If mcolGenes Is Nothing OrElse mcolGenes.Count = 0 Then Exit Sub
            If Not goSecurity.AuthorizedARM3(oDP.SymbolType) Then Exit Sub
            ' Every pass uses the GA, so it is pointed at this block's tables first.
            SetupGA()

            Select Case tSettings.nPass
                Case enuNeuralNetworkPass.enuCollectDataInitialize
                    ' ReRun drops the stored samples so collection starts afresh; otherwise the
                    ' new samples are added to the stored ones.
                    If moGA.ReRun Then moGA.DeleteSamples()
                Case enuNeuralNetworkPass.enuCollectData
                    ' The symbol filter decides whether this symbol contributes samples at all.
                    If PassesSymbolFilter(oSymbol, oDP) Then CollectSamples(CType(oDP, COTDPBase), oSymbol, lStartRec, lNumRec, tSettings, oResult, oSignals)
                Case enuNeuralNetworkPass.enuTrain
                    ' Train works on every sample stored for the block, not only on this symbol's.
                    Train()
                Case enuNeuralNetworkPass.enuAnalyze
                    Score(oDP, lStartRec, lNumRec, oSymbol, oSignals, anScoreLong, anScoreShort)
            End Select

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>Symbol list: the symbol or its commodity is listed; commodity group: the symbol's CommodityGroup field.</summary>
    Private Function PassesSymbolFilter(ByVal oSymbol As INSSymbol, ByVal oDP As CNSDPBase) As Boolean
        Select Case mtSymbolFilter.nFilter
            Case enuSymbolFilter.enuSymbolFilterSymbolList
                If mtSymbolFilter.asCommodities Is Nothing Then Return False
                ' A missing symbol object falls back to the data's own symbol. Array.IndexOf
                ' compares exactly, so the upper-cased symbol or commodity matches only list
                ' entries written in upper case.
                Dim sSymbol As String = If(oSymbol Is Nothing, oDP.Symbol, oSymbol.Symbol).ToUpper
                Dim sCommodity As String = If(oSymbol Is Nothing, "", If(oSymbol.Commodity, "")).ToUpper
                Return Array.IndexOf(mtSymbolFilter.asCommodities, sSymbol) >= 0 OrElse (sCommodity.Length > 0 AndAlso Array.IndexOf(mtSymbolFilter.asCommodities, sCommodity) >= 0)
            Case enuSymbolFilter.enuSymbolFilterCommodityGroup
                If oSymbol Is Nothing Then Return False
                ' Compared ignoring case. A symbol object is needed to read the group, so without
                ' one no record passes.
                Return String.Compare(If(oSymbol.GetString("CommodityGroup"), ""), If(mtSymbolFilter.sCommodityGroup, ""), True) = 0
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>The genes of one side (inputs that are not only for the other side), in order.</summary>
    Private Function SideGenes(ByVal bLong As Boolean) As List(Of Integer)
        ' Example: gene 1 is long only, gene 2 short only and gene 3 has any other signal, so the
        ' long side is {1, 3} and the short side {2, 3}.
        Dim anIndex As New List(Of Integer)
        For n As Integer = 1 To mcolGenes.Count
            Dim tInput As TypeInput = mcolGenes.Item(n)
            ' The values are 1-based positions in mcolGenes. The side's samples store them as
            ' Gene1, Gene2 and so on in this order, so Gene1 of the short side in the example
            ' above is gene 2.
            If tInput.nSignal <> IIf(bLong, enuAISignalType.enuShort, enuAISignalType.enuLong) Then anIndex.Add(n)
        Next
        Return anIndex
    End Function

    Private Sub CollectSamples(ByVal oDP As COTDPBase, ByVal oSymbol As INSSymbol, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal tSettings As TypeAnalyzeSettings, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase)
        Dim nStart, nNum As Integer
        Dim anVotedSig(), anVotedRec() As Integer
        Dim anLongScore(), anShortScore() As Short
        Dim afGenes(,), afFilters(,) As Single
        Dim abNone(,) As Boolean

        ' Samples come only from voted signals, so a strategy without a signals object gives none.
        If oSignals Is Nothing Then Exit Sub
        ' GetTrainingPeriod narrows the records to the GA's training period (nStart, nNum); an
        ' empty period means no samples for this symbol.
        If GetTrainingPeriod(True, moGA, Nothing, Nothing, oDP, lStartRec, lNumRec, tSettings, 0, nStart, nNum) <= 0 Then Exit Sub
        If oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anVotedSig, anVotedRec, anLongScore, anShortScore) <= 0 Then Exit Sub

        ' Gene values come back as afGenes(gene, record) for the training period. A failed upload,
        ' of the genes or of the filters, skips the symbol.
        If Not UploadData(mcolGenes, oDP, nStart, nNum, msVBARootName & "Gene", afGenes, abNone, enuAIType.enuGeneticAlgorithm, False, mcolTimeframes, Nothing, Nothing) Then Exit Sub
        If mcolDataFilters.Count > 0 Then
            If Not UploadData(mcolDataFilters, oDP, nStart, nNum, msVBARootName & "Filter", afFilters, abNone, enuAIType.enuGeneticAlgorithm, True, mcolTimeframes, Nothing, Nothing) Then Exit Sub
        End If

        Dim sStrategyName As String = Path.GetFileNameWithoutExtension(msStrategyPath)
        Using oConn As CADOConnection = OpenConnection(msStrategyPath, "", Nothing)
            For n As Integer = 0 To anVotedRec.Length - 1
                Dim nRec As Integer = anVotedRec(n)
                ' Only signals inside the training period become samples.
                If nRec < nStart OrElse nRec > nStart + nNum - 1 Then Continue For
                Dim nSign As modSignals.enuSigSign = modSignals.SigSign(anVotedSig(n))
                ' Signals that are neither long nor short are skipped.
                If nSign <> modSignals.enuSigSign.enuLong AndAlso nSign <> modSignals.enuSigSign.enuShort Then Continue For
                Dim bLong As Boolean = (nSign = modSignals.enuSigSign.enuLong)
                ' RunFor limits collection to the sides the GA will train.
                If moGA.RunFor = CGeneticAlgorithm.enuRunFor.Longs AndAlso Not bLong Then Continue For
                If moGA.RunFor = CGeneticAlgorithm.enuRunFor.Shorts AndAlso bLong Then Continue For
                If Not PassesDataFilters(afFilters, nRec, bLong) Then Continue For

                Dim nBars As Integer
                Dim oOrder As COrderStrategy = Nothing
                ' The target trade of the signal: GetTargetOrders applies the trade plan or the
                ' stops and reports the bars held. No order, or an entry or exit price that is not
                ' positive, gives no sample.
                If Not GetTargetOrders(bLong, nRec, oDP, oSymbol, mbTradePlan, moTradePlans, moStops, tSettings, oResult, anLongScore, anShortScore, msUniqueID, sStrategyName, nBars, oOrder) Then Continue For
                If oOrder.fEntryValue <= 0 OrElse oOrder.fExitValue <= 0 Then Continue For

                ' Percent return, with the sign turned for shorts: an entry of 50 and an exit of
                ' 52 give 4 for a long and -4 for a short.
                Dim fTarget As Single = CSng((oOrder.fExitValue - oOrder.fEntryValue) / oOrder.fEntryValue * 100 * IIf(bLong, 1, -1))
                ' Bars held cannot run past the data: with 100 records, a signal on record 97 and
                ' 10 bars held, nBarsHeld is 2.
                Dim nBarsHeld As Integer = Math.Max(0, Math.Min(nBars, oDP.NumRec - 1 - nRec))
                ' The values follow the samples table's column order exactly, since the INSERT
                ' names no columns: Symbol, Date, Rec, Target, BarsInTrade, SNR, Excursion,
                ' WildersRisk, then the side's genes.
                Dim afValues As New List(Of Object) From {oDP.Symbol, oDP.Date(nRec), nRec, fTarget, nBarsHeld, _
                    SignalToNoiseRatio(bLong, nRec, nBarsHeld, oDP), Excursion(bLong, nRec, nBarsHeld, fTarget, oDP), WildersRisk(bLong, nRec, nBarsHeld, oDP)}
                Dim anGenes As List(Of Integer) = SideGenes(bLong)
                For Each nGene As Integer In anGenes
                    afValues.Add(afGenes(nGene, nRec))
                Next
                ' The table is created with as many gene columns as the side has at its first
                ' sample.
                EnsureSamplesTable(oConn, bLong, anGenes.Count)
                ' The values go in as positional OleDb parameters, one ? each.
                Command(oConn, "INSERT INTO [" & SamplesTable(bLong) & "] VALUES (" & String.Join(", ", Enumerable.Repeat("?", afValues.Count)) & ")", afValues.ToArray()).ExecuteNonQuery()
            Next
        End Using
    End Sub

    ''' <summary>Every required data filter must be true (non-zero) on the record.</summary>
    Private Function PassesDataFilters(ByVal afFilters(,) As Single, ByVal nRec As Integer, ByVal bLong As Boolean) As Boolean
        ' No filter data, as when there are no data filters, lets every record pass.
        If afFilters Is Nothing Then Return True
        For n As Integer = 1 To mcolDataFilters.Count
            Dim tInput As TypeInput = mcolDataFilters.Item(n)
            ' Filters not marked required, and those only for the other side, are ignored.
            ' afFilters is indexed by the filter's 1-based position.
            If Not tInput.bRequired Then Continue For
            If tInput.nSignal = IIf(bLong, enuAISignalType.enuShort, enuAISignalType.enuLong) Then Continue For
            If afFilters(n, nRec) = 0 Then Return False
        Next
        Return True
    End Function

    Private Function SamplesTable(ByVal bLong As Boolean) As String
        ' The same names that SaveSettings copies and DeleteSettings drops.
        Return msUniqueID & IIf(bLong, "_Data-L", "_Data-S")
    End Function

    Private Sub EnsureSamplesTable(ByVal oConn As CADOConnection, ByVal bLong As Boolean, ByVal nGenes As Integer)
        ' An existing table keeps its columns even if the number of genes changed after it was
        ' made.
        If oConn.TableExists(SamplesTable(bLong)) Then Exit Sub
        Dim sSQL As String = "CREATE TABLE [" & SamplesTable(bLong) & "] ([Symbol] TEXT(255) NOT NULL, [Date] DATE NOT NULL, [Rec] INT NOT NULL, " & _
                             "[Target] FLOAT NOT NULL, [BarsInTrade] INT NOT NULL, [SNR] FLOAT NOT NULL, [Excursion] FLOAT NOT NULL, [WildersRisk] FLOAT NOT NULL"
        ' Gene columns are numbered by position within the side, not by the gene's number in the
        ' block.
        For n As Integer = 1 To nGenes
            sSQL &= ", [Gene" & n & "] FLOAT NOT NULL"
        Next
        oConn.ExecuteNonQuery(sSQL & ")")
    End Sub

#End Region

#Region "Training"

    Private Sub Train()
        ' Training stops without any ARM3 licence.
        If Not (goSecurity.AuthorizedARM3Stocks() Or goSecurity.AuthorizedARM3Futures() Or goSecurity.AuthorizedARM3Funds()) Then Exit Sub

        ' Each side is trained separately from its own samples table, and RunFor can skip a side.
        For Each bLong As Boolean In New Boolean() {True, False}
            If moGA.RunFor = CGeneticAlgorithm.enuRunFor.Longs AndAlso Not bLong Then Continue For
            If moGA.RunFor = CGeneticAlgorithm.enuRunFor.Shorts AndAlso bLong Then Continue For

            Dim dtSamples As DataTable
            Using oConn As CADOConnection = OpenConnection(msStrategyPath, "", Nothing)
                If Not oConn.TableExists(SamplesTable(bLong)) Then Continue For
                ' Samples come in date order, so the first and last rows give the span of the
                ' dynamic windows.
                dtSamples = oConn.GetDataTable("SELECT * FROM [" & SamplesTable(bLong) & "] ORDER BY [Date] ASC", SamplesTable(bLong))
            End Using
            If dtSamples.Rows.Count = 0 Then Continue For

            Dim nGenes As Integer = SideGenes(bLong).Count
            ' The edges come from all of the side's samples and replace the stored edges of that
            ' side.
            Dim aafEdges()() As Single = BinEdges(dtSamples, nGenes, moGA.Discretization)
            If bLong Then mafBinEdgesLong = aafEdges Else mafBinEdgesShort = aafEdges

            ' The GA is sized for this side's genes, where SetupGA uses the larger side.
            moGA.Genes = CShort(nGenes)
            ' With Automatic, the GA's InitializeSettings runs before training.
            If moGA.Automatic Then moGA.InitializeSettings(False)

            If moGA.Dynamic Then
                ' One training per window end, each on the samples dated before that end.
                ' PerformTraining gets the end date, and a True return stops the remaining windows
                ' of this side.
                For Each dEnd As Date In WindowEnds(CDate(dtSamples.Rows(0)("Date")), CDate(dtSamples.Rows(dtSamples.Rows.Count - 1)("Date")), moGA.DynamicStep)
                    If Not LoadTrainingSamples(dtSamples, aafEdges, dEnd) Then Continue For
                    If goProcess IsNot Nothing Then goProcess.ProcessMajor = TL("Training %1 (%2): %3", msUniqueID, IIf(bLong, TL("Long"), TL("Short")), dEnd.ToShortDateString())
                    If moGA.PerformTraining(bLong, dEnd) Then Exit For
                Next
            Else
                ' Static GA: every sample (all are before Date.MaxValue), and Date.MinValue as the
                ' training date.
                LoadTrainingSamples(dtSamples, aafEdges, Date.MaxValue)
                If goProcess IsNot Nothing Then goProcess.ProcessMajor = TL("Training %1 (%2)", msUniqueID, IIf(bLong, TL("Long"), TL("Short")))
                moGA.PerformTraining(bLong, Date.MinValue)
            End If
        Next

        ' The bin edges belong to the KB just stored.
        If msStrategyPath.Length > 0 Then
            ' Only the bins are written now; the other settings wait for the next save.
            Dim oIni As New CIni(msStrategyPath, msUniqueID)
            oIni.SaveData("Bins", "Long", EdgesToText(mafBinEdgesLong))
            oIni.SaveData("Bins", "Short", EdgesToText(mafBinEdgesShort))
            oIni.Dispose()
        End If
        ' The training samples are released, so any later Fitness event rates every rule lowest.
        manTrainBins = Nothing
    End Sub

    ''' <summary>Equal-count bin edges of each gene over the samples (nBins - 1 ascending values).</summary>
    Private Shared Function BinEdges(ByVal dtSamples As DataTable, ByVal nGenes As Integer, ByVal nBins As Integer) As Single()()
        ' Edge k is the sorted value at position floor(k × count / nBins), and an edge equal to
        ' the one before it is dropped. Ten samples valued 1 to 10 with four bins give positions
        ' 2, 5 and 7, so the edges are 3, 6 and 8; if all ten values are equal, only one edge is
        ' left.
        Dim aafEdges(nGenes - 1)() As Single
        ' Fewer than two bins count as two, so each gene gets at least one edge.
        nBins = Math.Max(2, nBins)
        For g As Integer = 0 To nGenes - 1
            Dim afValues As New List(Of Single)
            For Each oRow As DataRow In dtSamples.Rows
                afValues.Add(CSng(oRow("Gene" & (g + 1))))
            Next
            afValues.Sort()
            Dim afEdge As New List(Of Single)
            For k As Integer = 1 To nBins - 1
                Dim fEdge As Single = afValues(Math.Min(afValues.Count - 1, CInt(Math.Floor(k * afValues.Count / nBins))))
                If afEdge.Count = 0 OrElse fEdge > afEdge(afEdge.Count - 1) Then afEdge.Add(fEdge)
            Next
            aafEdges(g) = afEdge.ToArray()
        Next
        Return aafEdges
    End Function

    ''' <summary>The bin of a value: the number of edges at or below it.</summary>
    Private Shared Function BinOf(ByVal afEdges() As Single, ByVal fValue As Single) As Integer
        Dim nBin As Integer
        ' No edges give bin 0. With edges 3, 6 and 8: 2.5 is bin 0, 5 is bin 1, 6 is bin 2 and 9
        ' is bin 3. The edges must ascend, since counting stops at the first edge above the value.
        If afEdges Is Nothing Then Return 0
        For Each fEdge As Single In afEdges
            If fValue >= fEdge Then nBin += 1 Else Exit For
        Next
        Return nBin
    End Function

    Private Shared Function WindowEnds(ByVal dFirst As Date, ByVal dLast As Date, ByVal nStep As Integer) As List(Of Date)
        Dim adEnds As New List(Of Date)
        ' Ends start one step after the first sample's day and keep coming until one passes the
        ' last sample, so the last window holds every sample. With the first sample on day 10 of a
        ' month, the last 50 days later and a monthly step, the ends fall one and two months after
        ' day 10; the second is past the last sample and closes the list.
        Dim dEnd As Date = dFirst.Date
        Do
            ' Step 0 is a day, 1 a week, 2 a month, 3 three months and 4 six months; any other
            ' value is a year.
            Select Case nStep
                Case 0 : dEnd = dEnd.AddDays(1)
                Case 1 : dEnd = dEnd.AddDays(7)
                Case 2 : dEnd = dEnd.AddMonths(1)
                Case 3 : dEnd = dEnd.AddMonths(3)
                Case 4 : dEnd = dEnd.AddMonths(6)
                Case Else : dEnd = dEnd.AddYears(1)
            End Select
            adEnds.Add(dEnd)
        Loop While dEnd <= dLast
        Return adEnds
    End Function

    ''' <summary>The samples before dEnd as bins and outcomes for the Fitness event. False when there are none.</summary>
    Private Function LoadTrainingSamples(ByVal dtSamples As DataTable, ByVal aafEdges()() As Single, ByVal dEnd As Date) As Boolean
        Dim colRows As New List(Of DataRow)
        For Each oRow As DataRow In dtSamples.Rows
            ' Strictly before the end, so a sample dated on a window end belongs to the next
            ' window.
            If CDate(oRow("Date")) < dEnd Then colRows.Add(oRow)
        Next
        If colRows.Count = 0 Then Return False

        ' The arrays are parallel and replace those of the previous window or side.
        ReDim manTrainBins(colRows.Count - 1)
        ReDim mafTrainTarget(colRows.Count - 1)
        ReDim manTrainBars(colRows.Count - 1)
        ReDim mafTrainSNR(colRows.Count - 1)
        ReDim mafTrainExcursion(colRows.Count - 1)
        ReDim mafTrainWilders(colRows.Count - 1)
        For n As Integer = 0 To colRows.Count - 1
            ' One bin per edge list, so only as many gene columns are read as the side has edge
            ' lists.
            Dim anBins(aafEdges.Length - 1) As Integer
            For g As Integer = 0 To aafEdges.Length - 1
                anBins(g) = BinOf(aafEdges(g), CSng(colRows(n)("Gene" & (g + 1))))
            Next
            manTrainBins(n) = anBins
            mafTrainTarget(n) = CSng(colRows(n)("Target"))
            manTrainBars(n) = CInt(colRows(n)("BarsInTrade"))
            mafTrainSNR(n) = CSng(colRows(n)("SNR"))
            mafTrainExcursion(n) = CSng(colRows(n)("Excursion"))
            mafTrainWilders(n) = CSng(colRows(n)("WildersRisk"))
        Next
        Return True
    End Function

    Private Shared Function RuleMatches(ByVal anRule() As Integer, ByVal anBins() As Integer) As Boolean
        ' -1 is a gene the rule does not care about; every other position must equal the sample's
        ' bin. Only the shorter length is compared: rule {2, -1, 0} matches bins {2, 3, 0} but not
        ' {2, 3, 1}.
        For g As Integer = 0 To Math.Min(anRule.Length, anBins.Length) - 1
            If anRule(g) <> -1 AndAlso anRule(g) <> anBins(g) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Rates a rule on the samples it matches: their number (Hits), mean return (Profit, percent),
    ''' percent gaining at least ConstraintMinHRProfit (HitRate), return per year (APR), standard
    ''' deviation, the means of the samples' signal to noise, excursion and Wilders' risk, and mean
    ''' bars held; Fitness is the statistic the FitnessType names (a rule matching nothing rates
    ''' lowest).
    ''' </summary>
    Private Sub moGA_Fitness(ByVal anRule() As Integer, ByRef tStats As CGeneticAlgorithm.TypeRuleStats) Handles moGA.Fitness
        Dim nHits, nWins, nBars As Integer
        Dim dSum, dSumSq, dSNR, dExcursion, dWilders As Double

        ' Outside training, with no samples loaded, every rule rates lowest.
        If manTrainBins Is Nothing Then
            tStats.Fitness = Single.MinValue
            Exit Sub
        End If

        For n As Integer = 0 To manTrainBins.Length - 1
            If Not RuleMatches(anRule, manTrainBins(n)) Then Continue For
            nHits += 1
            dSum += mafTrainTarget(n)
            dSumSq += CDbl(mafTrainTarget(n)) * mafTrainTarget(n)
            ' A win is a return at or above ConstraintMinHRProfit, which need not be zero.
            If mafTrainTarget(n) >= moGA.ConstraintMinHRProfit Then nWins += 1
            nBars += manTrainBars(n)
            dSNR += mafTrainSNR(n)
            dExcursion += mafTrainExcursion(n)
            dWilders += mafTrainWilders(n)
        Next

        ' Hits is set even for a rule with no match.
        tStats.Hits = nHits
        If nHits = 0 Then
            tStats.Fitness = Single.MinValue
            Exit Sub
        End If

        ' Example: three matching samples return 2, -1 and 5 percent over 4, 6 and 5 bars, with
        ' ConstraintMinHRProfit 0. That gives Profit 2, HitRate 66.67, AvgBarsInTrade 5, APR 2 ×
        ' 252 / 5 = 100.8 and StDeviation sqrt(30 / 3 - 4) = 2.45.
        Dim dMean As Double = dSum / nHits
        tStats.Profit = CSng(dMean)
        tStats.HitRate = CSng(100.0 * nWins / nHits)
        tStats.AvgBarsInTrade = CSng(nBars / nHits)
        ' APR stays 0 when no bars were held, and an average under one bar counts as one.
        tStats.APR = CSng(IIf(nBars > 0, dMean * 252 / Math.Max(1.0, tStats.AvgBarsInTrade), 0))
        ' The variance is the mean of squares minus the squared mean; a negative result from
        ' rounding is held at 0.
        tStats.StDeviation = CSng(Math.Sqrt(Math.Max(0, dSumSq / nHits - dMean * dMean)))
        tStats.SNR = CSng(dSNR / nHits)
        tStats.Excursion = CSng(dExcursion / nHits)
        tStats.WildersRisk = CSng(dWilders / nHits)

        ' FitnessType picks which statistic becomes Fitness; any type not listed uses Profit.
        Select Case moGA.FitnessType
            Case CGeneticAlgorithm.enuFitnessType.eAPR : tStats.Fitness = tStats.APR
            Case CGeneticAlgorithm.enuFitnessType.eHitRate : tStats.Fitness = tStats.HitRate
            Case CGeneticAlgorithm.enuFitnessType.eSignalToNoise : tStats.Fitness = tStats.SNR
            Case CGeneticAlgorithm.enuFitnessType.eExcursion : tStats.Fitness = tStats.Excursion
            Case CGeneticAlgorithm.enuFitnessType.eWilders : tStats.Fitness = tStats.WildersRisk
            Case Else : tStats.Fitness = tStats.Profit
        End Select
    End Sub

#End Region

#Region "Scoring"

    ''' <summary>
    ''' One side's rules as three parallel lists: entry r of each is rule r's window date, its gene
    ''' bins and its statistics in masStatisticColumns order.
    ''' </summary>
    Private Class CSideRules
        Public adDates As New List(Of Date)
        Public aanRules As New List(Of Integer())
        Public aafStats As New List(Of Single())
    End Class

    ''' <summary>The side's KB rules that pass the canned lookup and the disabled genes, with their dates.</summary>
    Private Function LoadRules(ByVal bLong As Boolean, ByVal nGenes As Integer) As CSideRules
        Dim oRules As New CSideRules
        Dim sTable As String = msUniqueID & IIf(bLong, "_Rules-L", "_Rules-S")
        Dim sDisabledLong As String = "", sDisabledShort As String = ""

        ' Without a strategy file there are no rules, and the side scores nothing.
        If msStrategyPath.Length = 0 OrElse Not File.Exists(msStrategyPath) Then Return oRules

        ' The lookup without the date condition of a dynamic GA: each record picks its window below.
        Dim oFilterGA As New CGeneticAlgorithm With {.FilterRuleNumberEnabled = moGA.FilterRuleNumberEnabled, .FilterRuleNumber = moGA.FilterRuleNumber}
        ' The filter uses the canned level currently chosen (mnCannedSetting), and disabled genes
        ' add their own condition to it.
        Dim sWhere As String = oFilterGA.GetSQLFilter(matCannedSettings(mnCannedSetting), Date.MinValue, bLong, CGeneticAlgorithm.enuGALookupType.Standard)
        DisabledGenesStatement(mcolGenes, sDisabledLong, sDisabledShort)
        Dim sDisabled As String = IIf(bLong, sDisabledLong, sDisabledShort)
        If sDisabled.Length > 0 Then sWhere &= IIf(sWhere.Length > 0, " AND ", "") & sDisabled

        Using oConn As CADOConnection = OpenConnection(msStrategyPath, "", Nothing)
            If Not oConn.TableExists(sTable) Then Return oRules
            ' Rules come ordered by window date and then by rule number; the index in these lists,
            ' plus one, is what DoVoteProbe shows as Rule.
            Dim dtRules As DataTable = oConn.GetDataTable("SELECT * FROM [" & sTable & "]" & IIf(sWhere.Length > 0, " WHERE " & sWhere, "") & " ORDER BY [Date], [Rule]", sTable)
            For Each oRow As DataRow In dtRules.Rows
                Dim anRule(nGenes - 1) As Integer
                For g As Integer = 0 To nGenes - 1
                    ' A gene column that the rules table lacks counts as don't care (-1).
                    anRule(g) = If(dtRules.Columns.Contains("Gene" & (g + 1)), CInt(oRow("Gene" & (g + 1))), -1)
                Next
                Dim afStats(masStatisticColumns.Length - 1) As Single
                For s As Integer = 0 To masStatisticColumns.Length - 1
                    afStats(s) = CSng(oRow(masStatisticColumns(s)))
                Next
                oRules.adDates.Add(CDate(oRow("Date")))
                oRules.aanRules.Add(anRule)
                oRules.aafStats.Add(afStats)
            Next
        End Using
        Return oRules
    End Function

    Private Sub Score(ByVal oDP As CNSDPBase, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Dim afGenes(,) As Single
        Dim abNone(,) As Boolean
        ' nEnd is clamped to the data: with 100 records, a start of 90 and 20 records asked for,
        ' scoring stops at 99.
        Dim nEnd As Integer = Math.Min(oDP.NumRec - 1, lStartRec + lNumRec - 1)

        ' Scores cover every record; records outside the range, outside the symbol filter or
        ' without rules stay 0.
        ReDim anScoreLong(oDP.NumRec - 1)
        ReDim anScoreShort(oDP.NumRec - 1)
        If PassesSymbolFilter(oSymbol, oDP) AndAlso lStartRec <= nEnd Then
            If UploadData(mcolGenes, oDP, lStartRec, nEnd - lStartRec + 1, msVBARootName & "Gene", afGenes, abNone, enuAIType.enuGeneticAlgorithm, False, mcolTimeframes, Nothing, Nothing) Then
                ' Both sides share one upload, indexed by the genes' 1-based positions.
                ScoreSide(True, oDP, afGenes, lStartRec, nEnd, anScoreLong)
                ScoreSide(False, oDP, afGenes, lStartRec, nEnd, anScoreShort)
            End If
        End If

        If oSignals Is Nothing Then Exit Sub

        Dim anSig As New List(Of Integer), anRec As New List(Of Integer)
        For nRec As Integer = lStartRec To nEnd
            ' A signal is set only where exactly one side scores above zero, and a record where
            ' both do gets none. A statistic can be negative, and a negative score counts as no
            ' score here.
            If anScoreLong(nRec) > 0 AndAlso anScoreShort(nRec) <= 0 Then
                anSig.Add(enuSignals.enuSignalsLong) : anRec.Add(nRec)
            ElseIf anScoreShort(nRec) > 0 AndAlso anScoreLong(nRec) <= 0 Then
                anSig.Add(enuSignals.enuSignalsShort) : anRec.Add(nRec)
            End If
        Next
        Dim anSigArray() As Integer = anSig.ToArray(), anRecArray() As Integer = anRec.ToArray()
        ' The vote line gets the signals together with both score arrays.
        oSignals.SetVoteLine(oDP.Periodicity, oDP.Compression, oDP.NumRec, anSigArray.Length, anSigArray, anRecArray, anScoreLong, anScoreShort)
    End Sub

    Private Sub ScoreSide(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal afGenes(,) As Single, ByVal nStart As Integer, ByVal nEnd As Integer, ByVal anScore() As Short)
        Dim aafEdges()() As Single = IIf(bLong, mafBinEdgesLong, mafBinEdgesShort)
        Dim anGenes As List(Of Integer) = SideGenes(bLong)
        ' Missing edges, or edges made for a different number of genes than the side has now,
        ' leave the side's scores at 0.
        If aafEdges Is Nothing OrElse aafEdges.Length <> anGenes.Count Then Exit Sub

        Dim oRules As CSideRules = LoadRules(bLong, anGenes.Count)
        If oRules.aanRules.Count = 0 Then Exit Sub

        ' anBins is reused for every record.
        Dim anBins(anGenes.Count - 1) As Integer
        For nRec As Integer = nStart To nEnd
            For g As Integer = 0 To anGenes.Count - 1
                anBins(g) = BinOf(aafEdges(g), afGenes(anGenes(g), nRec))
            Next

            ' Static KB: every rule. Dynamic: the rules of the latest window ended by this bar.
            Dim dWindow As Date = Date.MinValue
            If moGA.Dynamic Then
                For Each dDate As Date In oRules.adDates
                    ' A record's window is the latest rule date not after the record's date;
                    ' records before the first window score 0.
                    If dDate <= oDP.Date(nRec) AndAlso dDate > dWindow Then dWindow = dDate
                Next
                If dWindow = Date.MinValue Then Continue For
            End If

            Dim nMatches As Integer
            Dim dSum As Double
            Dim fBest As Single = Single.NaN
            For r As Integer = 0 To oRules.aanRules.Count - 1
                ' In a dynamic GA only the rules of that window count.
                If moGA.Dynamic AndAlso oRules.adDates(r) <> dWindow Then Continue For
                If Not RuleMatches(oRules.aanRules(r), anBins) Then Continue For
                nMatches += 1
                ' A Statistic outside 0 to 10 collects nothing here and falls back to counting
                ' matches below.
                If mnStatistic >= 0 AndAlso mnStatistic < masStatisticColumns.Length Then
                    Dim fValue As Single = oRules.aafStats(r)(mnStatistic)
                    dSum += fValue
                    ' The least deviation is the best; for the others the largest.
                    If Single.IsNaN(fBest) OrElse IIf(mnStatistic = 5, fValue < fBest, fValue > fBest) Then fBest = fValue
                End If
            Next

            If nMatches = 0 Then
                anScore(nRec) = 0
            ElseIf mnStatistic < 0 OrElse mnStatistic >= masStatisticColumns.Length Then
                ' Count score: the number of matching rules, clamped to MAX_SCORE.
                anScore(nRec) = CShort(Math.Min(nMatches, MAX_SCORE))
            Else
                ' Calculation 1 averages the matching rules and any other value takes the best.
                ' Example: Statistic 2 (HitRate, 2 decimals) averaging 66.67 scores 6667;
                ' Statistic 4 (SNR, 5 decimals) of 1.2 gives 120000 and is clamped to 32767.
                Dim fValue As Double = IIf(mnCalculation = 1, dSum / nMatches, fBest) * 10 ^ manStatisticDecimals(mnStatistic)
                anScore(nRec) = CShort(Math.Max(Short.MinValue, Math.Min(MAX_SCORE, Math.Round(fValue))))
            End If
            ' In VB a local declared inside a loop body without an initializer keeps its value
            ' from the previous pass, so the counters are reset here for the next record.
            nMatches = 0 : dSum = 0 : fBest = Single.NaN
        Next
    End Sub

#End Region

#Region "Plot, probe and assistant"

    ''' <summary>
    ''' The block draws nothing of its own and has no tracks, so Plot and ClickTrack are empty.
    ''' </summary>
    Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
    End Sub

    ''' <summary>Button 1: the assistant; with Shift: the probe of the record.</summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Dim sNativeInfo As String = String.Empty

        Try
            If nButton <> 1 Then Exit Sub
            ' Any Shift state other than 0 opens the probe, and only for a record inside the data.
            If nShift = 0 Then
                Using oForm As New frmBlockGASignalsAssistant(msStrategyPath, msUniqueID)
                    oForm.ShowDialog()
                End Using
            ElseIf oDP IsNot Nothing AndAlso lRec >= 0 AndAlso lRec < oDP.NumRec Then
                DoVoteProbe(oDP, lRec)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shows what the GA sees on record nRec for the side that scores there (long first): each
    ''' gene's value and bin, and the best matching rule with its statistics.
    ''' </summary>
    Private Sub DoVoteProbe(ByVal oDP As CNSDPBase, ByVal nRec As Integer)
        Dim anLong(), anShort() As Short
        Dim afGenes(,) As Single
        Dim abNone(,) As Boolean

        SetupGA()
        ' The probe scores the one record by Fitness (Statistic 0) and then restores the user's
        ' Statistic. With no symbol object, a commodity-group filter fails, both scores stay 0 and
        ' the long side is shown.
        Dim nStatistic As Integer = mnStatistic
        mnStatistic = 0
        Score(oDP, nRec, 1, Nothing, Nothing, anLong, anShort)
        mnStatistic = nStatistic

        ' Long unless only the short side scores.
        Dim bLong As Boolean = Not (anShort(nRec) > 0 AndAlso anLong(nRec) <= 0)
        Dim oProbe As New CAIProbe
        oProbe.Rec = nRec
        oProbe.LongSig = bLong
        oProbe.Dynamic = moGA.Dynamic
        If bLong Then
            ' UploadData fills the probe's long or short slot for the record, depending on the
            ' side.
            UploadData(mcolGenes, oDP, nRec, 1, msVBARootName & "Gene", afGenes, abNone, enuAIType.enuGeneticAlgorithm, False, mcolTimeframes, oProbe, Nothing)
        Else
            UploadData(mcolGenes, oDP, nRec, 1, msVBARootName & "Gene", afGenes, abNone, enuAIType.enuGeneticAlgorithm, False, mcolTimeframes, Nothing, oProbe)
        End If

        Dim aafEdges()() As Single = IIf(bLong, mafBinEdgesLong, mafBinEdgesShort)
        Dim anGenes As List(Of Integer) = SideGenes(bLong)
        Dim anBins(anGenes.Count - 1) As Integer
        For g As Integer = 0 To anGenes.Count - 1
            ' Genes beyond the stored edges keep bin 0 and show no bins.
            If aafEdges IsNot Nothing AndAlso g < aafEdges.Length Then
                anBins(g) = BinOf(aafEdges(g), afGenes(anGenes(g), nRec))
                If g < oProbe.AIResults.Count Then
                    oProbe.AIResults(g).Bins = aafEdges(g)
                    oProbe.AIResults(g).Bin = anBins(g)
                End If
            End If
        Next

        Dim oRules As CSideRules = LoadRules(bLong, anGenes.Count)
        For r As Integer = 0 To oRules.aanRules.Count - 1
            If Not RuleMatches(oRules.aanRules(r), anBins) Then Continue For
            ' The best matching rule by Fitness (statistic 0) is shown, searched over the rules of
            ' every window. Indexes 1, 2, 3, 5 and 8 are Profit, HitRate, APR, StDeviation and
            ' Hits.
            If oProbe.RuleReqBin Is Nothing OrElse oRules.aafStats(r)(0) > oProbe.Fitness Then
                oProbe.Rule = r + 1
                oProbe.RuleReqBin = oRules.aanRules(r)
                oProbe.Fitness = oRules.aafStats(r)(0)
                oProbe.ProfitPerTrade = oRules.aafStats(r)(1)
                oProbe.HitRate = oRules.aafStats(r)(2)
                oProbe.APR = oRules.aafStats(r)(3)
                oProbe.StdDev = oRules.aafStats(r)(5)
                oProbe.Hits = CInt(oRules.aafStats(r)(8))
                oProbe.DynamicDate = oRules.adDates(r)
            End If
        Next

        Using oForm As New frmBlockGASignalsProbe(mcolGenes, oProbe, moGA.FitnessType, msStrategyPath, msUniqueID, moStopNBar, moStopNPP, GetSignalTypes(mcolGenes))
            oForm.ShowDialog()
        End Using
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>The GA works on this block's tables of the strategy database.</summary>
    Private Sub SetupGA()
        ' Every GA call then works on the tables named by this ID in this database.
        moGA.Name = msUniqueID
        moGA.Path = msStrategyPath
        ' Sized for the larger side; Train resizes it for each side.
        If mcolGenes IsNot Nothing Then moGA.Genes = CShort(Math.Max(SideGenes(True).Count, SideGenes(False).Count))
    End Sub

    Private Shared Function OpenConnection(ByVal sPath As String, ByVal sPassword As String, ByVal oADOConn As OleDb.OleDbConnection) As CADOConnection
        Dim oConn As CADOConnection
        ' Wraps a connection the caller already has, or else opens the strategy file through the
        ' Jet OLE DB provider. Either way the connection is open on return, and callers dispose of
        ' it with Using.
        If oADOConn IsNot Nothing Then
            oConn = New CADOConnection(oADOConn)
        Else
            oConn = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sPath, sPassword)
        End If
        If oConn.State = ConnectionState.Closed Then oConn.Open()
        Return oConn
    End Function

    Private Shared Function Command(ByVal oConn As CADOConnection, ByVal sSQL As String, ByVal aoValues() As Object) As OleDb.OleDbCommand
        ' OleDb binds ? parameters by position, so the values must come in the order of the SQL's
        ' placeholders; the name given to each is not used for binding.
        Dim oCommand As New OleDb.OleDbCommand(sSQL, oConn.Connection)
        For Each oValue As Object In aoValues
            oCommand.Parameters.AddWithValue("?", oValue)
        Next
        Return oCommand
    End Function

    ''' <summary>The in-memory input tables, with the columns UpdateAIDataTables writes, when none were loaded.</summary>
    Private Sub EnsureInputTables()
        If mdtGenes Is Nothing Then mdtGenes = NewInputTable(False)
        If mdtFilters Is Nothing Then mdtFilters = NewInputTable(True)
        If mdtGeneParams Is Nothing Then mdtGeneParams = NewParamsTable()
        If mdtFilterParams Is Nothing Then mdtFilterParams = NewParamsTable()
    End Sub

    Private Shared Function NewInputTable(ByVal bFilters As Boolean) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Number", GetType(Integer))
        dt.Columns.Add("Measurement", GetType(String))
        dt.Columns.Add("Symbol", GetType(String))
        dt.Columns.Add("Timeframe", GetType(Integer))
        dt.Columns.Add("Dynamic", GetType(Boolean))
        dt.Columns.Add("Tolerance", GetType(Integer))
        dt.Columns.Add("Signal", GetType(Integer))
        dt.Columns.Add("Type", GetType(Integer))
        dt.Columns.Add("Req", GetType(Boolean))
        ' Only genes have the per-side disabled flags and iteration counts. These columns match
        ' the ones CreateInputTables makes.
        If Not bFilters Then
            dt.Columns.Add("DisabledLong", GetType(Boolean))
            dt.Columns.Add("DisabledShort", GetType(Boolean))
            dt.Columns.Add("IterationsLong", GetType(Integer))
            dt.Columns.Add("IterationsShort", GetType(Integer))
        End If
        Return dt
    End Function

    Private Shared Function NewParamsTable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Number", GetType(Integer))
        dt.Columns.Add("Parameter", GetType(Integer))
        dt.Columns.Add("ParameterName", GetType(String))
        dt.Columns.Add("Value", GetType(Single))
        Return dt
    End Function

    Private Sub CreateInputTables(ByVal oConn As CADOConnection)
        For Each bFilters As Boolean In New Boolean() {False, True}
            Dim sTable As String = msUniqueID & IIf(bFilters, FILTERS_TABLE, GENES_TABLE)
            If Not oConn.TableExists(sTable) Then
                ' Tables are made only when missing; an existing table is not altered.
                Dim sSQL As String = "CREATE TABLE [" & sTable & "] ([Number] INT NOT NULL, [Measurement] TEXT(255) NOT NULL, [Symbol] TEXT(255) NOT NULL, " & _
                                     "[Timeframe] INT NOT NULL, [Dynamic] BIT NOT NULL, [Tolerance] INT NOT NULL, [Signal] INT NOT NULL, [Type] INT NOT NULL, [Req] BIT NOT NULL, "
                If Not bFilters Then sSQL &= "[DisabledLong] BIT NOT NULL, [DisabledShort] BIT NOT NULL, [IterationsLong] INT NOT NULL, [IterationsShort] INT NOT NULL, "
                ' Number is the key of an input, and a parameter is keyed by its input's Number
                ' together with Parameter.
                oConn.ExecuteNonQuery(sSQL & "Primary Key ([Number]))")
            End If
            Dim sParams As String = msUniqueID & IIf(bFilters, FILTERPARAMS_TABLE, GENEPARAMS_TABLE)
            If Not oConn.TableExists(sParams) Then
                oConn.ExecuteNonQuery("CREATE TABLE [" & sParams & "] ([Number] INT NOT NULL, [Parameter] INT NOT NULL, [ParameterName] TEXT(255) NOT NULL, [Value] SINGLE NOT NULL, Primary Key ([Number], [Parameter]))")
            End If
        Next
    End Sub

    ''' <summary>The table's rows become those of dtRows (the columns the table has).</summary>
    Private Shared Sub ReplaceRows(ByVal oConn As CADOConnection, ByVal sTable As String, ByVal dtRows As DataTable, ByVal sOrder As String)
        ' Every row is deleted first, so the table ends up holding exactly the rows of dtRows.
        oConn.ExecuteNonQuery("DELETE FROM [" & sTable & "]")
        If dtRows Is Nothing Then Exit Sub
        ' Read only for its columns, since the table was just emptied: it gives the target's
        ' schema to build each row against.
        Dim dtTarget As DataTable = oConn.GetDataTable("SELECT * FROM [" & sTable & "] ORDER BY " & sOrder, sTable)
        For Each oRow As DataRow In dtRows.Rows
            ' Rows deleted in memory are not written.
            If oRow.RowState = DataRowState.Deleted Then Continue For
            Dim oNew As DataRow = dtTarget.NewRow()
            For Each oColumn As DataColumn In dtTarget.Columns
                ' Columns missing from dtRows, or null in the row, get False, an empty string or
                ' 0, since the tables' columns are NOT NULL.
                If dtRows.Columns.Contains(oColumn.ColumnName) AndAlso Not IsDBNull(oRow(oColumn.ColumnName)) Then
                    oNew(oColumn.ColumnName) = oRow(oColumn.ColumnName)
                ElseIf oColumn.DataType Is GetType(Boolean) Then
                    oNew(oColumn.ColumnName) = False
                ElseIf oColumn.DataType Is GetType(String) Then
                    oNew(oColumn.ColumnName) = ""
                Else
                    oNew(oColumn.ColumnName) = 0
                End If
            Next
            Dim aoValues As New List(Of Object)
            Dim asColumns As New List(Of String)
            For Each oColumn As DataColumn In dtTarget.Columns
                asColumns.Add("[" & oColumn.ColumnName & "]")
                aoValues.Add(oNew(oColumn.ColumnName))
            Next
            ' The INSERT names its columns, so the values line up with them whatever the table's
            ' column order.
            Command(oConn, "INSERT INTO [" & sTable & "] (" & String.Join(", ", asColumns) & ") VALUES (" & String.Join(", ", Enumerable.Repeat("?", aoValues.Count)) & ")", aoValues.ToArray()).ExecuteNonQuery()
        Next
    End Sub

#End Region

End Class
