' Scores each bar for a long entry and a short entry with trained consensus matrices and votes
' signals from those scores. This part covers the block's lifecycle: serialization of its input
' and matrix tables, loading, saving and editing settings in the strategy database and its CIni
' store, copying another block's setup (SetBlocks), plotting scores, and sending each Analyze pass
' to the collection, training or scoring routines in the other partial file. msStrategyPath is the
' Data Source of every Jet OLEDB connection, and msUniqueID is the prefix of every table name.
' LoadSettings must run before Analyze, because it creates the score caches and builds the inputs
' and matrices that scoring reads.
Imports System.Runtime.Serialization
Imports ZenveLor
Imports VelnoMex
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex.modAppUtils
Imports VelnoMex.modUtility
Imports VelnoMex.modDBUtils
Imports VelnoMex.modAITypes
Imports ZenveLor.modAutoML
Imports ZenveLor.modMain
Imports VelnoMex.CADOConnection
Imports VTConsensusMatrixSolver110
Imports VTConsensusMatrixSolver110.CMatrix

<Serializable()> _
Partial Public Class CBlockConsensus
    Inherits ZenveLor.CStrategyBlockBase
    Implements ISerializable, IDisposable

    ''' <summary>
    ''' Suffix that turns msUniqueID into the inputs table name. A block with ID "B7" reads and
    ''' writes "[B7_Variables]", which has one row per input and is keyed by Number.
    ''' </summary>
    Private Const INPUTS_TABLE As String = "_Variables"
    ''' <summary>
    ''' Suffix of the per-input parameter table. Its primary key is Number plus Parameter, and
    ''' Number links each row back to the input with the same Number in the inputs table.
    ''' </summary>
    Private Const SYSTEMPARAMS_TABLE As String = "_SystemParams"
    ''' <summary>
    ''' Path of the strategy database. Every connection in this class uses it as its Data Source,
    ''' and it is also the base for CIni, the score log file name and the matrices' Path. SetBlocks
    ''' swaps it for a while and restores it in its Finally block.
    ''' </summary>
    Private msStrategyPath As String
    ''' <summary>
    ''' Prefix of the scripts this block generates, built by ScriptNameFix from the strategy name
    ''' and the unique ID. The input script is this prefix plus "Input", and UploadData is given
    ''' that name when it reads input values.
    ''' </summary>
    Private msVBARootName As String

    ''' <summary>
    ''' Read from Settings/ShowSymbol only when the matrix is not Global. It is passed to the editor
    ''' and is saved as an empty string while it is Nothing.
    ''' </summary>
    Private msSelectedSymbol As String
    ''' <summary>
    ''' Saved to Settings/ShowDate by SaveINISettings. Nothing in this class assigns it, so it keeps
    ''' its default value.
    ''' </summary>
    Private mdSelectedDate As Date
    ''' <summary>
    ''' Saved to Settings/ShowIndividual by SaveINISettings. Like mdSelectedDate, it is only written
    ''' out and never set here.
    ''' </summary>
    Private mnSelectedIndividual As Integer
    Public Enum enuClusterMethod
        enuAverage = 0
        enuMinimum = 1
        enuMaximum = 2
    End Enum

    Private Enum enuMAType
        enuExponential = 0
        enuSimple = 1
        enuTriangular = 2
        enuWeighted = 3
    End Enum

    ''' <summary>
    ''' A 1-based Collection of TypeInput items, rebuilt by InitInputs from the two input tables.
    ''' Each item's nSignal (long, short or both) decides which side's matrix sees that input. Count
    ''' gates Trainable (needs more than 1), Analyze (needs at least 1) and the text of Description.
    ''' </summary>
    Private mcolInputs As Collection

    ''' <summary>
    ''' Stop and trade-plan objects, all filled by InitStops. Description reads the Enabled flags of
    ''' the two stop objects, and GetTargetOrders reads the trade plans and mbTradePlan when it
    ''' builds training targets.
    ''' </summary>
    Private moStops As CBlockStops
    Private moTradePlans As CBlockTradePlans
    Private mbTradePlan As Boolean

    ''' <summary>
    ''' The training date window. A reset sets the start to today and the end to 1/1/1970, so the
    ''' first collected symbol always moves the start earlier and the end later.
    ''' PerformDataCollection only ever widens the window, and PerformFinalTasks saves it.
    ''' </summary>
    Private mdTrainDateStart As Date
    Private mdTrainDateEnd As Date
    ''' <summary>
    ''' Row counts of the Data-L and Data-S tables, set by CountSamples. SaveDataToTable adds new
    ''' Rec keys after them, so new rows never collide with old ones.
    ''' </summary>
    Private mnLongSamples As Integer
    Private mnShortSamples As Integer

    ''' <summary>
    ''' Score thresholds, compared with &gt;= in Score. When the LongCutoff or ShortCutoff key is
    ''' missing, both fall back to the ScoreCutoff value. Example: a settings file that holds only
    ''' ScoreCutoff 40 gives both sides a cutoff of 40.
    ''' </summary>
    Private mfLongCutOff As Single
    Private mfShortCutoff As Single
    ''' <summary>
    ''' Loaded from Train/Value, which defaults to True. PerformFinalTasks clears it once a matrix
    ''' exists. Together with mbCollect it decides whether Trainable, Analyze, TrainPerSymbol and
    ''' Train do any work.
    ''' </summary>
    Private mbRetrain As Boolean
    ''' <summary>
    ''' Selects which formula CalculateTargetPerRecord uses for the training target of each record.
    ''' </summary>
    Private mnTargetType As VTConsensusMatrixSolver110.CMatrix.enuTargetType
    Private mbShowLongSettings As Boolean
    ''' <summary>
    ''' When True, AssignScore computes actual scores and appends one line per scored bar to a text
    ''' log. TrainPerSymbol and Train pass its negation to frmMatrixRun.Run.
    ''' </summary>
    Private mbLogScore As Boolean
    Private mfTargetParameter As Single
    Private msVBATargetLong As String
    Private msVBATargetshort As String
    ''' <summary>
    ''' When True, Score compares the raw matrix prediction with the cutoffs instead of the 0..100
    ''' score, and AssignScore stops clamping the score.
    ''' </summary>
    Private mbTargetCutoff As Boolean

    'These variables identify the state of the block:
    Private mbDataCollectionComplete As Boolean
    ''' <summary>
    ''' When True, InitializeDataCollection keeps earlier results instead of deleting them, and
    ''' collection passes still run when mbRetrain is False.
    ''' </summary>
    Private mbCollect As Boolean

    ''' <summary>
    ''' mdtNNInputs, mdtSystemParams and mdsData are replaced together by LoadInputs and by the
    ''' deserialization constructor. This keeps the relation in mdsData pointing at the current pair
    ''' of tables.
    ''' </summary>
    Private mdtNNInputs As DataTable
    Private mdtSystemParams As DataTable
    Private mdsData As DataSet       'a dataset joining 'Variables' and 'TimeInParameters' tables

    ''' <summary>
    ''' In-memory copies of the trained matrix tables, one set for the long side (L) and one for the
    ''' short side (S). GetObjectData, SaveSettings and SetBlocks refresh them from disk, and
    ''' CopyMatrices writes them into another strategy file.
    ''' </summary>
    Private mdtMatrixL As DataTable
    Private mdtMatrixS As DataTable
    Private mdtGridL As DataTable
    Private mdtGridS As DataTable
    Private mdtCertaintyL As DataTable
    Private mdtCertaintyS As DataTable
    Private mdtOutputGridL As DataTable
    Private mdtOutputGridS As DataTable

    ''' <summary>
    ''' One stats table per input, for each side, stored at index input number minus 1. For example,
    ''' the table "_Stats3-L" is held in madtStatsL(2).
    ''' </summary>
    Private madtStatsL() As DataTable
    Private madtStatsS() As DataTable

    Private moStopNBar As ZenveLor.CStopBase
    Private moStopNPP As ZenveLor.CStopBase

    ''' <summary>
    ''' Besides its own long-side role, moLongMatrix is where Global, TrainFor and the existence
    ''' checks are read for both sides. LoadNetworksFromDB replaces both fields with newly loaded
    ''' matrices, so after it they hold the last symbol's pair.
    ''' </summary>
    Private moLongMatrix As VTConsensusMatrixSolver110.CMatrix
    Private moShortMatrix As VTConsensusMatrixSolver110.CMatrix
    ''' <summary>
    ''' One CSymbolMatrix per trained symbol, or a single entry in Global mode. It stays Nothing
    ''' until LoadNetworksFromDB finds trained tables, and EditSettingsEx sets it to Nothing when a
    ''' matrix is reset.
    ''' </summary>
    Private matMatrix() As VTConsensusMatrixSolver110.CSymbolMatrix
    ''' <summary>
    ''' Cached score arrays keyed by "symbol;periodicity;compression", together with the date of the
    ''' last scored bar for each key. Analyze reuses a cached pair only while that date equals the
    ''' current last bar date. LoadSettings creates empty dictionaries on every load.
    ''' </summary>
    Private mcolLongScoreValues As Dictionary(Of String, Short())
    Private mcolShortScoreValues As Dictionary(Of String, Short())
    Private mcolScoreLastDate As Dictionary(Of String, Date)

    ''' <summary>
    ''' A new block with its default settings (the strategy editor creates blocks so, by name).
    ''' </summary>
    Public Sub New()
        ' Creates the Collection at once, so Count can be read before any settings have been
        ' loaded.
        mcolInputs = New Collection
    End Sub

    ''' <summary>
    ''' Rebuilds a block from a stream written by GetObjectData, reading the same keys. It restores
    ''' tables and matrices first, then applies the serialized CIni, because ApplySettings rebuilds
    ''' mcolInputs from the restored tables. msStrategyPath is not stored in the stream, so
    ''' InitMatrices receives whatever value the field holds at that point.
    ''' </summary>
    Protected Sub New(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        Me.New()

        ' The restored copy counts as changed and gets a new settings date, so the next save
        ' writes it.
        mbDirty = True
        mdSettingsDate = Now

        mdtNNInputs = CType(oData.GetValue("mdtNNInputs", GetType(DataTable)), DataTable)
        mdtSystemParams = CType(oData.GetValue("mdtSystemParams", GetType(DataTable)), DataTable)
        ' The relation on Number can only be built after both tables have been read from the
        ' stream.
        mdsData = VelnoMex.CADOConnection.ConnectTables("Parameters", mdtNNInputs, "Number", mdtSystemParams, "Number")

        moLongMatrix = CType(oData.GetValue("moLongMatrix", GetType(VTConsensusMatrixSolver110.CMatrix)), VTConsensusMatrixSolver110.CMatrix)
        moShortMatrix = CType(oData.GetValue("moShortMatrix", GetType(VTConsensusMatrixSolver110.CMatrix)), VTConsensusMatrixSolver110.CMatrix)

        mdtMatrixL = CType(oData.GetValue("mdtMatrixL", GetType(DataTable)), DataTable)
        mdtMatrixS = CType(oData.GetValue("mdtMatrixS", GetType(DataTable)), DataTable)
        mdtGridL = CType(oData.GetValue("mdtGridL", GetType(DataTable)), DataTable)
        mdtGridS = CType(oData.GetValue("mdtGridS", GetType(DataTable)), DataTable)
        mdtOutputGridL = CType(oData.GetValue("mdtOutputGridL", GetType(DataTable)), DataTable)
        mdtOutputGridS = CType(oData.GetValue("mdtOutputGridS", GetType(DataTable)), DataTable)
        mdtCertaintyL = CType(oData.GetValue("mdtCertaintyL", GetType(DataTable)), DataTable)
        mdtCertaintyS = CType(oData.GetValue("mdtCertaintyS", GetType(DataTable)), DataTable)
        madtStatsL = CType(oData.GetValue("madtStatsL", GetType(DataTable())), DataTable())
        madtStatsS = CType(oData.GetValue("madtStatsS", GetType(DataTable())), DataTable())

        'Apply settings:
        Dim oIni As CIni
        oIni = CType(oData.GetValue("oIni", GetType(CIni)), CIni)
        ' False skips stop initialization here; the stop settings still come from the serialized
        ' CIni through InitStops. Then InitMatrices runs, because it counts inputs from the
        ' mcolInputs that ApplySettings has just rebuilt.
        ApplySettings(oIni, False)

        InitMatrices(msStrategyPath, oIni)
    End Sub

    ''' <summary>
    ''' Serializes the block. It first reloads every matrix table that exists in the database
    ''' (disposing the cached copy) so the stream holds what is on disk, then writes the tables
    ''' under fixed keys. All long-side tables are written only if Matrix-L exists, and all
    ''' short-side tables only if Matrix-S exists; otherwise Nothing is stored for them.
    ''' </summary>
    <System.Security.Permissions.SecurityPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)> _
    Protected Sub GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext)
        Dim nInput As Integer
        Dim sSQL As String
        Dim bLongExists As Boolean
        Dim bShortExists As Boolean

        ' The CIni starts empty and is filled by SaveINISettings at the end, so the stream carries
        ' the settings held in memory, not those in the file.
        Dim oIni As New CIni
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

        'Save input tables:
        oData.AddValue("mdtNNInputs", mdtNNInputs, GetType(DataTable))
        oData.AddValue("mdtSystemParams", mdtSystemParams, GetType(DataTable))

        oData.AddValue("moLongMatrix", moLongMatrix, GetType(VTConsensusMatrixSolver110.CMatrix))
        oData.AddValue("moShortMatrix", moShortMatrix, GetType(VTConsensusMatrixSolver110.CMatrix))

        'Save data:
        sSQL = "SELECT * FROM [" 'End After TableName

        Dim sOrderID As String = "] ORDER BY ID ASC"
        Dim sOrderEpoch As String = "] ORDER BY Epoch ASC"
        Dim sOrderBin As String = "] ORDER BY Bin ASC"

        'Save Matrices:
        oConn.Open()

        Dim sTableName As String = msUniqueID & "_Matrix-L"
        Dim sSQLTables As String
        ' Only the presence of Matrix-L decides whether the long-side Grid, OutputGrid, Certainty
        ' and Stats tables are serialized at the end of this method.
        bLongExists = oConn.TableExists(sTableName)
        If bLongExists Then
            If mdtMatrixL IsNot Nothing Then
                mdtMatrixL.Dispose()
            End If
            sSQLTables = sSQL & sTableName & sOrderID & EditOrderStatement()
            mdtMatrixL = oConn.GetDataTable(sSQLTables, sTableName)
        End If
        sTableName = msUniqueID & "_Matrix-S"
        bShortExists = oConn.TableExists(sTableName)
        If bShortExists Then
            If mdtMatrixS IsNot Nothing Then
                mdtMatrixS.Dispose()
            End If
            sSQLTables = sSQL & sTableName & sOrderID & EditOrderStatement()
            mdtMatrixS = oConn.GetDataTable(sSQLTables, sTableName)
        End If

        sTableName = msUniqueID & "_Grid-L"
        If oConn.TableExists(sTableName) Then
            If mdtGridL IsNot Nothing Then
                mdtGridL.Dispose()
            End If
            sSQLTables = sSQL & sTableName & sOrderID & EditOrderStatement()
            mdtGridL = oConn.GetDataTable(sSQLTables, sTableName)
        End If
        sTableName = msUniqueID & "_Grid-S"
        If oConn.TableExists(sTableName) Then
            If mdtGridS IsNot Nothing Then
                mdtGridS.Dispose()
            End If
            sSQLTables = sSQL & sTableName & sOrderID & EditOrderStatement()
            mdtGridS = oConn.GetDataTable(sSQLTables, sTableName)
        End If

        sTableName = msUniqueID & "_OutputGrid-L"
        If oConn.TableExists(sTableName) Then
            If mdtOutputGridL IsNot Nothing Then
                mdtOutputGridL.Dispose()
            End If
            sSQLTables = sSQL & sTableName & sOrderID & EditOrderStatement()
            mdtOutputGridL = oConn.GetDataTable(sSQLTables, sTableName)
        End If
        sTableName = msUniqueID & "_OutputGrid-S"
        If oConn.TableExists(sTableName) Then
            If mdtOutputGridS IsNot Nothing Then
                mdtOutputGridS.Dispose()
            End If
            sSQLTables = sSQL & sTableName & sOrderID & EditOrderStatement()
            mdtOutputGridS = oConn.GetDataTable(sSQLTables, sTableName)
        End If

        sTableName = msUniqueID & "_Certainty-L"
        If oConn.TableExists(sTableName) Then
            If mdtCertaintyL IsNot Nothing Then
                mdtCertaintyL.Dispose()
            End If
            sSQLTables = sSQL & sTableName & sOrderEpoch & EditOrderStatement()
            mdtCertaintyL = oConn.GetDataTable(sSQLTables, sTableName)
        End If
        sTableName = msUniqueID & "_Certainty-S"
        If oConn.TableExists(sTableName) Then
            If mdtCertaintyS IsNot Nothing Then
                mdtCertaintyS.Dispose()
            End If
            sSQLTables = sSQL & sTableName & sOrderEpoch & EditOrderStatement()
            mdtCertaintyS = oConn.GetDataTable(sSQLTables, sTableName)
        End If

        ' Each stats table found resizes the array to exactly nInput entries with ReDim Preserve.
        ' So after the loop the length matches the highest-numbered table that exists; if none
        ' exists, the array keeps its previous size.
        If mcolInputs IsNot Nothing Then
            For nInput = 1 To mcolInputs.Count
                sTableName = msUniqueID & "_Stats" & nInput & "-L"
                If oConn.TableExists(sTableName) Then
                    sSQLTables = sSQL & sTableName & sOrderBin & EditOrderStatement()
                    ReDim Preserve madtStatsL(nInput - 1)
                    If madtStatsL(nInput - 1) IsNot Nothing Then
                        madtStatsL(nInput - 1).Dispose()
                    End If
                    madtStatsL(nInput - 1) = oConn.GetDataTable(sSQLTables, sTableName)
                End If
            Next

            For nInput = 1 To mcolInputs.Count
                sTableName = msUniqueID & "_Stats" & nInput & "-S"
                If oConn.TableExists(sTableName) Then
                    sSQLTables = sSQL & sTableName & sOrderBin & EditOrderStatement()
                    ReDim Preserve madtStatsS(nInput - 1)
                    If madtStatsS(nInput - 1) IsNot Nothing Then
                        madtStatsS(nInput - 1).Dispose()
                    End If
                    madtStatsS(nInput - 1) = oConn.GetDataTable(sSQLTables, sTableName)
                End If
            Next
        End If

        'Reset unused tables to set them to nothing:
        oData.AddValue("mdtMatrixL", IIf(bLongExists, mdtMatrixL, Nothing), GetType(DataTable))
        oData.AddValue("mdtGridL", IIf(bLongExists, mdtGridL, Nothing), GetType(DataTable))
        oData.AddValue("mdtOutputGridL", IIf(bLongExists, mdtOutputGridL, Nothing), GetType(DataTable))
        oData.AddValue("mdtCertaintyL", IIf(bLongExists, mdtCertaintyL, Nothing), GetType(DataTable))
        oData.AddValue("madtStatsL", IIf(bLongExists, madtStatsL, Nothing), GetType(DataTable()))

        oData.AddValue("mdtMatrixS", IIf(bShortExists, mdtMatrixS, Nothing), GetType(DataTable))
        oData.AddValue("mdtGridS", IIf(bShortExists, mdtGridS, Nothing), GetType(DataTable))
        oData.AddValue("mdtOutputGridS", IIf(bShortExists, mdtOutputGridS, Nothing), GetType(DataTable))
        oData.AddValue("mdtCertaintyS", IIf(bShortExists, mdtCertaintyS, Nothing), GetType(DataTable))
        oData.AddValue("madtStatsS", IIf(bShortExists, madtStatsS, Nothing), GetType(DataTable()))

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

        ' The settings object is filled and added last, after the connection has been released.
        SaveINISettings(oIni)
        oData.AddValue("oIni", oIni, GetType(CIni))
    End Sub

    ''' <summary>
    ''' The explicit ISerializable implementation simply forwards to the protected GetObjectData.
    ''' </summary>
    Private Sub ISerializable_GetObjectData(ByVal oData As SerializationInfo, ByVal oContext As StreamingContext) Implements ISerializable.GetObjectData
        GetObjectData(oData, oContext)
    End Sub

    ''' <summary>
    ''' Returns the fixed name "Consensus". VBAScriptNotifyName returns this value too.
    ''' </summary>
    Public Overrides Function Name() As String
        Const sPROCEDURE As String = "Name"

        Dim sNativeStack As String = String.Empty

        Try
            Name = "Consensus"

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds two localized lines: whether the block is trained, then either "Not Configured" or
    ''' the input count and the exit method. Example: long matrix present, 3 inputs and the N-Bar
    ''' stop enabled give "Trained", "3 Inputs", "N-Bar".
    ''' </summary>
    Public Overrides Function Description() As String
        Const sPROCEDURE As String = "Description"

        Dim sNativeStack As String = String.Empty

        Try
            Dim sText As String
            Dim oConn As CADOConnection
            Dim bLongExists As Boolean
            Dim bShortExists As Boolean

            ' When no strategy path is known, both existence flags stay False and the text starts
            ' with "Not Trained".
            If msStrategyPath IsNot Nothing Then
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
                ' Called on the long matrix, this one check fills both flags through ByRef
                ' parameters.
                moLongMatrix.CheckMatrixExistance(oConn, msUniqueID, bLongExists, bShortExists)
                oConn.Close()
                oConn.Dispose()
            End If

            sText = IIf(bLongExists Or bShortExists, "", "Not ") _
                    & "Trained" & vbNewLine
            If mcolInputs Is Nothing OrElse mcolInputs.Count = 0 Then
                sText = sText & "Not Configured"
            Else
                sText = sText & mcolInputs.Count & " Input" & IIf(mcolInputs.Count > 1, "s", "") & vbNewLine
                ' Only the first matching choice is shown: N-Bar stop, then Next Pivot Point stop,
                ' then trade plan, else plain orders.
                If moStopNBar.Enabled Then
                    sText = sText & "N-Bar"
                ElseIf moStopNPP.Enabled Then
                    sText = sText & "Next Pivot Point"
                ElseIf mbTradePlan Then
                    sText = sText & "Trade Plan"
                Else
                    sText = sText & "Orders"
                End If
            End If
            Description = TL(sText)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Overrides Function LongDescription() As String
        Const sPROCEDURE As String = "LongDescription"

        Dim sNativeStack As String = String.Empty

        Try
            LongDescription = "Generates or filter signals using consesus of measurements"
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Const sPROCEDURE As String = "Symbol"

            Dim sNativeStack As String = String.Empty

            Try
                ' The block reports no symbol of its own.
                Symbol = ""
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Timeframe() As Integer
        Get
            Const sPROCEDURE As String = "Timeframe"

            Dim sNativeStack As String = String.Empty

            Try
                ' The block reports timeframe 0 rather than a fixed period of its own.
                Timeframe = 0
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property AcceptsMultipleConnections() As Boolean
        Get
            Const sPROCEDURE As String = "AcceptsMultipleConnections"

            Dim sNativeStack As String = String.Empty

            Try
                ' Only one upstream block may connect to this block.
                AcceptsMultipleConnections = False
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasTracks() As Boolean
        Get
            Const sPROCEDURE As String = "HasTracks"

            Dim sNativeStack As String = String.Empty

            Try
                HasTracks = False
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasVote() As Boolean
        Get
            Const sPROCEDURE As String = "HasVote"

            Dim sNativeStack As String = String.Empty

            Try
                ' The block casts votes; Score publishes them through SetVoteLine.
                HasVote = True
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property HasFilters() As Boolean
        Get
            Const sPROCEDURE As String = "HasFilters"

            Dim sNativeStack As String = String.Empty

            Try
                HasFilters = False
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property AllowedAsLastBlock() As Boolean
        Get
            Const sPROCEDURE As String = "AllowedAsLastBlock"

            Dim sNativeStack As String = String.Empty

            Try
                AllowedAsLastBlock = True
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Training is requested only when Retrain or Collect is set and there are at least two inputs.
    ''' Example: Retrain True with 2 inputs gives enuAITrainFull, and the same with 1 input gives
    ''' enuAITrainNone. Every return inside the first branch gives enuAITrainFull, including the one
    ''' after the database check.
    ''' </summary>
    Public Overrides ReadOnly Property Trainable() As enuAITrain
        Get
            Const sPROCEDURE As String = "Trainable"

            Dim sNativeStack As String = String.Empty

            Try
                If (mbRetrain Or mbCollect) And mcolInputs.Count > 1 Then
                    ' With no long matrix yet, the block cannot check any data, so it asks for
                    ' full training right away.
                    If moLongMatrix Is Nothing Then
                        Return enuAITrain.enuAITrainFull
                    End If
                    If mbDataCollectionComplete And moLongMatrix.Global Then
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
                        Dim bRetrain As Boolean

                        oConn.Open()
                        bRetrain = moLongMatrix.CheckDataExistance(oConn, msUniqueID, False, False)
                        oConn.Close()
                        oConn.Dispose()

                        If bRetrain And mbCollect = False Then
                            'has to retrain for sure
                            Return enuAITrain.enuAITrainFull
                        End If
                    End If
                    'still may have to train
                    Return enuAITrain.enuAITrainFull
                Else
                    Return enuAITrain.enuAITrainNone
                End If
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Overload without database objects. It passes Nothing for both, so LoadSettings uses the
    ''' given path and opens its own connection.
    ''' </summary>
    Public Overrides Sub LoadSettings(sStrategyPath As String, sProfilePath As String, sResultsPath As String, ByVal sStrategyPassWord As String)
        Const sPROCEDURE As String = "LoadSettings"

        Dim sNativeStack As String = String.Empty

        Try
            LoadSettings(sStrategyPath, sProfilePath, sResultsPath, sStrategyPassWord, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the block in a fixed order. CheckVersion upgrades old schemas before ValidateTables
    ''' checks them. LoadInputs must come before ApplySettings, which builds mcolInputs from the
    ''' tables, and ApplySettings before InitMatrices, which counts those inputs. Old scripts are
    ''' deleted before SaveInputScripts writes them again.
    ''' </summary>
    Public Overrides Sub LoadSettings(ByVal sStrategyPath As String, ByVal sProfilePath As String, ByVal sResultsPath As String, ByVal sStrategyPassWord As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDb.OleDbConnection)
        Const sPROCEDURE As String = "LoadSettings"
        Dim sNativeStack As String = String.Empty

        Dim oConn As CADOConnection

        Try
            Dim sStrategyName As String
            Dim oIni As CIni

            ' Or, not OrElse: the caller's database name and connection are used only when both
            ' are supplied. If either is missing, the path argument is used and a new connection
            ' is opened.
            If oDB Is Nothing Or oADOConn Is Nothing Then
                msStrategyPath = sStrategyPath
            Else
                msStrategyPath = oDB.Name
            End If
            ' The score caches are emptied on every load, so scores from an earlier configuration
            ' are never reused.
            mcolLongScoreValues = New Dictionary(Of String, Short())
            mcolShortScoreValues = New Dictionary(Of String, Short())
            mcolScoreLastDate = New Dictionary(Of String, Date)

            sStrategyName = IO.Path.GetFileNameWithoutExtension(msStrategyPath)
            ' Example: strategy file "Trend" and ID "B7" give ScriptNameFix("Trend_B7_"), and the
            ' input script is that result plus "Input".
            msVBARootName = VTVBA110.CIDE.ScriptNameFix(sStrategyName & "_" & msUniqueID & "_")
            Dim sFileTo As String = msVBARootName & "Input"

            goProcess.ProcessMajor = TL("Loading: %1: %2", IO.Path.GetFileNameWithoutExtension(msStrategyPath), msUniqueID)

            oIni = New CIni(msStrategyPath, msUniqueID, sStrategyPassWord, oDB)

            If oDB Is Nothing Or oADOConn Is Nothing Then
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
                                        "Data Source=" & msStrategyPath, sStrategyPassWord)
            Else
                ' Wraps the caller's open connection. The Finally block below closes and disposes
                ' oConn whichever way it was built.
                oConn = New CADOConnection(oADOConn)
            End If
            ' A connection passed in by the caller may already be open, so it is opened only when
            ' it is closed.
            If oConn.State = Data.ConnectionState.Closed Then
                oConn.Open()
            End If

            CheckVersion(oIni, oConn)
            CreateAllTables(oConn, oIni)
            ' Raises an error when the schema does not match, which leaves the rest of this method
            ' undone.
            ValidateTables(oConn)
            UpdateMeasurements(oConn, msUniqueID, modAITypes.enuAIType.enuFuzzyLogic, False)
            LoadInputs(oConn)

            'Clean-up scripts:
            CStrategyManager.DeleteScriptsOfThisBlock(sStrategyName, msVBARootName)

            'Apply settings:
            ApplySettings(oIni, True)

            InitMatrices(msStrategyPath, oIni)
            InitializeNetworksFromDB(oIni)


            ' Writes the input scripts again after the deletion above, using the target script
            ' names loaded by ApplySettings.
            SaveInputScripts(mdtNNInputs, msVBATargetLong, msVBATargetshort, msVBARootName, sFileTo, sStrategyName, modAITypes.enuAIType.enuFuzzyLogic, True, True)

            ' 1/1/1970 marks "never stored". In that case the current time is used and written
            ' back, so later loads find a real date.
            mdSettingsDate = oIni.LoadData("General", "SettingsDate", #1/1/1970#)
            If mdSettingsDate = #1/1/1970# Then
                mdSettingsDate = Now
                oIni.SaveData("General", "SettingsDate", mdSettingsDate)
            End If

            oIni.Dispose()
            oIni.Dispose()
            oIni = Nothing

            ' The block has just been read from disk, so it holds no unsaved changes.
            mbDirty = False
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        Finally
            ' oConn is still Nothing if the failure happened before it was created, hence the
            ' check.
            If oConn IsNot Nothing Then
                oConn.Close()
                oConn.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Has two modes. With bReSave it writes the whole block into the file sPath: it creates the
    ''' input tables, stamps the version, appends the input rows, loads the matrix tables from
    ''' msStrategyPath when none are cached, and copies them into sPath. Without bReSave it clears
    ''' and rewrites the input tables in place, then saves and applies the settings again.
    ''' </summary>
    Public Overrides Sub SaveSettings(ByVal sPath As String, ByVal bReSave As Boolean)
        Const sPROCEDURE As String = "SaveSettings"
        Dim sNativeStack As String = String.Empty

        Try
            Dim sSQL As String
            Dim oTable As DataTable
            Dim oConnIN As CADOConnection

            Dim oIni As New CIni(sPath, msUniqueID)

            oConnIN = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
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
                                    "Data Source=" & sPath)

            goProcess.ProcessMajor = TL("Saving: %1: %2", IO.Path.GetFileNameWithoutExtension(sPath), msUniqueID)

            ' The settings date changes only when something was edited.
            If mbDirty Then
                mdSettingsDate = Now
            End If

            If bReSave Then
                oConnIN.Open()
                CreateAllTables(oConnIN, oIni)
                ' On the next LoadSettings, CheckVersion reads year 2006 from this stamp. That is
                ' below 2011, so it runs both conversions and stamps "2011 R3G".
                oIni.SaveData("General", "StrategyVersion", "2006 R1")
                oConnIN.Close()

                ' Each Update call takes the query that selects the target table and the table of
                ' rows to write into it.
                sSQL = "SELECT * FROM [" & msUniqueID & INPUTS_TABLE & "] ORDER BY Number ASC"
                oTable = CopyAdd(mdtNNInputs)
                oConnIN.Update(oTable, sSQL)
                oTable.Dispose()
                oTable = Nothing

                sSQL = "SELECT * FROM [" & msUniqueID & SYSTEMPARAMS_TABLE & "] ORDER BY Number ASC, Parameter ASC"
                oTable = CopyAdd(mdtSystemParams)
                oConnIN.Update(oTable, sSQL)
                oTable.Dispose()
                oTable = Nothing
                oConnIN.Dispose()

                'Update existance on disk:
                If msStrategyPath IsNot Nothing AndAlso msStrategyPath.Length > 0 Then
                    'Check where Matrices exist:
                    If (mdtCertaintyL Is Nothing AndAlso mdtCertaintyS Is Nothing) Then
                        'Need to check existance to reload:
                        oConnIN = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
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
                        Dim bLongExists As Boolean
                        Dim bShortExists As Boolean

                        oConnIN.Open()
                        moLongMatrix.CheckMatrixExistance(oConnIN, msUniqueID, bLongExists, bShortExists)
                        If bLongExists Then moLongMatrix.LoadDataTables(oConnIN, True, msUniqueID, mdtMatrixL, mdtGridL, mdtOutputGridL, mdtCertaintyL, madtStatsL)
                        If bShortExists Then moShortMatrix.LoadDataTables(oConnIN, False, msUniqueID, mdtMatrixS, mdtGridS, mdtOutputGridS, mdtCertaintyS, madtStatsS)
                        oConnIN.Close()
                        oConnIN.Dispose()
                    End If
                End If

                ' Both matrices are pointed at sPath before CopyMatrices creates their tables
                ' there.
                moLongMatrix.Path = sPath
                moShortMatrix.Path = sPath
                oConnIN = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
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
                                        "Data Source=" & sPath)
                CopyMatrices(oConnIN)
                oConnIN.Dispose()

                SaveINISettings(oIni)
            Else
                ' Deleting every row before writing makes inputs removed in the editor disappear
                ' from the file as well.
                sSQL = "DELETE * FROM [" & msUniqueID & INPUTS_TABLE & "]"
                oConnIN.Open()
                oConnIN.ExecuteNonQuery(sSQL)
                oConnIN.Close()
                sSQL = "SELECT * FROM [" & msUniqueID & INPUTS_TABLE & "] ORDER BY Number ASC"
                oTable = CopyAdd(mdtNNInputs)
                oConnIN.Update(oTable, sSQL)
                oTable.Dispose()
                oTable = Nothing

                sSQL = "DELETE * FROM [" & msUniqueID & SYSTEMPARAMS_TABLE & "]"
                oConnIN.Open()
                oConnIN.ExecuteNonQuery(sSQL)
                oConnIN.Close()
                sSQL = "SELECT * FROM [" & msUniqueID & SYSTEMPARAMS_TABLE & "] ORDER BY Number ASC, Parameter ASC"
                oTable = CopyAdd(mdtSystemParams)
                oConnIN.Update(oTable, sSQL)
                oTable.Dispose()
                oTable = Nothing

                SaveINISettings(oIni)
                ' Applying the settings again rebuilds mcolInputs and the stops from what was just
                ' saved.
                ApplySettings(oIni, True)
            End If

            oConnIN.Dispose()
            oConnIN = Nothing

            oIni.Dispose()
            oIni = Nothing
            mbDirty = False
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Function EditSettings(ByVal sProfileName As String, ByVal sStrategyPath As String, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean

        Const sPROCEDURE As String = "EditSettings"
        Dim sNativeStack As String = String.Empty

        Try
            ' Forwards to EditSettingsEx without a parameter delegate.
            EditSettings = EditSettingsEx(sProfileName, sStrategyPath, Nothing, Nothing)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Shows the consensus dialog and returns True when the user confirms. On OK it reads the
    ''' edited values back, updates the input tables and sets mbDirty only if some saved setting or
    ''' table row changed. In every case it checks again whether collected data still exists and
    ''' writes the input scripts again.
    ''' </summary>
    Public Overrides Function EditSettingsEx(ByVal sProfileName As String, ByVal sPath As String, ByVal delAddParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter, ByVal delAddBlock As CStrategyBlockBase.DelegateAddStrategyMakerBlock) As Boolean
        Const sPROCEDURE As String = "EditSettings"
        Dim sNativeStack As String = String.Empty

        Try
            Dim oId As New frmBlockConsensus()
            Dim oIniIN As CIni
            Dim oIniOut As CIni
            Dim bModified As Boolean
            Dim sStrategyName As String
            Dim oConn As CADOConnection
            Dim delParam As CStrategyBlockBase.DelegateAddStrategyFinderParameter

            oIniIN = New CIni
            oIniOut = New CIni

            ' At least one of the three authorizations is needed; otherwise the block is left
            ' unchanged and False is returned.
            If Not (goSecurity.AuthorizedARM4Stocks Or goSecurity.AuthorizedARM4Futures Or goSecurity.AuthorizedARM4Funds) Then
                MsgBox(TL("You're not authorized to use the Consensus block."), MsgBoxStyle.Exclamation, TL("Not Authorized"))
                EditSettingsEx = False
                Exit Function
            End If

            mdelAddParam = delAddParam

            oId.BlockReadOnly = BlockReadOnly

            ' Snapshot of the settings before editing; oIniOut is compared with it after the
            ' dialog closes.
            SaveINISettings(oIniIN)
            InitMatrices(sPath, oIniIN)
            'Clean-up scripts:
            sStrategyName = IO.Path.GetFileNameWithoutExtension(sPath)
            CStrategyManager.DeleteScriptsOfThisBlock(sStrategyName, msVBARootName)
            ' The dialog gets a parameter callback only when the caller supplied one; otherwise
            ' delParam stays Nothing.
            If mdelAddParam IsNot Nothing Then delParam = AddressOf AddStrategyFinderParameters

            oId.Initialize(sPath, msUniqueID, mcolInputs, moStopNBar, moStopNPP, mnTargetType, _
                                                        mbRetrain, mfLongCutOff, mfShortCutoff, _
                                                        moLongMatrix, _
                                                        moShortMatrix, _
                                                        msVBARootName, _
                                                        msSelectedSymbol, _
                                                        mbLogScore, _
                                                        mfTargetParameter, _
                                                        msVBATargetLong, msVBATargetshort, _
                                                        mbTargetCutoff, _
                                                        goSecurity.AuthorizedDalrizaInternal, _
                                                        mbCollect, _
                                                        delParam)
            bModified = (oId.ShowDialog() = DialogResult.OK)
            ' A reset of either side clears both matrices and the per-symbol list. After that, the
            ' local lookup in LoadLocalMatrix returns Nothing until the networks are loaded again.
            If oId.ResetLong Or oId.ResetShort Then
                moLongMatrix.ResetMatrix()
                moShortMatrix.ResetMatrix()
                matMatrix = Nothing
            End If
            If bModified = True Then
                oId.GetValues(mcolInputs, moStopNBar, moStopNPP, mnTargetType, _
                                                    mbRetrain, mfLongCutOff, mfShortCutoff, _
                                                    moLongMatrix, _
                                                    moShortMatrix, _
                                                    msSelectedSymbol, _
                                                    msVBATargetLong, msVBATargetshort, _
                                                    mbTargetCutoff, mbCollect)
                UpdateAIDataTables(mcolInputs, modAITypes.enuAIType.enuFuzzyLogic, False, mdtNNInputs, mdtSystemParams)

                ' Each check runs only while no change has been found yet. The colon puts both
                ' statements under the single-line If, so the new settings are written and
                ' compared only when mbDirty is still False.
                If Not mbDirty Then SaveINISettings(oIniOut) : mbDirty = (oIniIN.CompareTo(oIniOut) <> 0)
                If Not mbDirty Then mbDirty = (mdtNNInputs.GetChanges IsNot Nothing)
                If Not mbDirty Then mbDirty = (mdtSystemParams.GetChanges IsNot Nothing)
                If Not mbDirty Then mbDirty = (mdsData.GetChanges IsNot Nothing)
            End If

            ' Collected data can be deleted outside this block, so the flag is checked against the
            ' database again.
            If mbDataCollectionComplete = True Then
                'mbDataCollectionComplete may be no longer true if data is deleted from tables in EVERY saved run...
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
                                                "Data Source=" & sPath)
                oConn.Open()
                If moLongMatrix.CheckDataExistance(oConn, msUniqueID, False, False) = False Then
                    mbDataCollectionComplete = False
                End If
                oConn.Close()
                oConn.Dispose()
            End If

            ' Runs even when the dialog was cancelled, because the scripts were deleted before it
            ' was shown.
            SaveInputScripts(mdtNNInputs, msVBATargetLong, msVBATargetshort, msVBARootName, msVBARootName & "Input", sStrategyName, modAITypes.enuAIType.enuFuzzyLogic, True, True)

            oIniIN.Dispose()
            oIniIN = Nothing
            oIniOut.Dispose()
            oIniOut = Nothing

            oId.Dispose()

            EditSettingsEx = bModified
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Drops the inputs table, the parameter table and the table named by the bare ID, each only if
    ''' it exists. It then deletes the matrix results and the block's scripts for the strategy in
    ''' sPath. The inner Finally releases the connection even if a DROP fails.
    ''' </summary>
    Public Overrides Sub DeleteSettings(ByVal sPath As String)
        Const sPROCEDURE As String = "DeleteSettings"

        Dim sNativeStack As String = String.Empty

        Try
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
                                    "Data Source=" & sPath)
            Dim sStrategyName As String

            oConn.Open()
            Try
                If oConn.TableExists(msUniqueID & INPUTS_TABLE) = True Then
                    oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_Variables]")
                End If
                If oConn.TableExists(Me.msUniqueID & SYSTEMPARAMS_TABLE) = True Then
                    oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "_SystemParams]")
                End If
                If oConn.TableExists(Me.msUniqueID) = True Then
                    oConn.ExecuteNonQuery("DROP TABLE [" & msUniqueID & "]")
                End If
            Finally
                oConn.Close()
                oConn.Dispose()
            End Try
            oConn = Nothing
            VTConsensusMatrixSolver110.CMatrix.DeleteResults(sPath, msUniqueID, False)

            'Clean-up scripts:
            sStrategyName = IO.Path.GetFileNameWithoutExtension(sPath)
            ' The script prefix is rebuilt from sPath, because this call may target a different
            ' strategy file from the one loaded.
            msVBARootName = VTVBA110.CIDE.ScriptNameFix(sStrategyName & "_" & msUniqueID & "_")
            CStrategyManager.DeleteScriptsOfThisBlock(sStrategyName, msVBARootName)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the sorted list of timeframes from the first nNumPCs entries of both arrays, with
    ''' each CPeriod as both key and value. A second identical period makes SortedList.Add throw,
    ''' which ends the loop.
    ''' </summary>
    Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
        Const sPROCEDURE As String = "SetTimeFrames"
        Dim sNativeStack As String = String.Empty

        Try
            Dim nIndex As Integer
            Dim oPeriod As VelnoMex.CPeriod

            mcolTimeframes = New SortedList(New VelnoMex.CPeriod, nNumPCs)

            For nIndex = 0 To nNumPCs - 1
                oPeriod = New VelnoMex.CPeriod(CType(anPeriodicity.GetValue(nIndex), enuPeriodicity), CType(anCompression.GetValue(nIndex), Short))
                mcolTimeframes.Add(oPeriod, oPeriod)
            Next
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' These names must match the keys tested in SetParameters.
    ''' </summary>
    Public Overrides Sub GetParameterList(ByVal colList As SortedList)
        Const sPROCEDURE As String = "GetParameterList"
        Dim sNativeStack As String = String.Empty

        Try
            'Parameters,that can be modified by the Strategy Finder

            colList.Add("Long Cutoff", enuFieldType.enuFieldTypeSingle)
            colList.Add("Short Cutoff", enuFieldType.enuFieldTypeSingle)
            colList.Add("Filter Type", enuFieldType.enuFieldTypeString)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub SetParameters(ByVal colList As SortedList)
        Const sPROCEDURE As String = "SetParameters"
        Dim sNativeStack As String = String.Empty

        Try
            ' Keys missing from the list leave the current values unchanged.
            If colList.Contains("Long Cutoff") Then mfLongCutOff = CType(colList.Item("Long Cutoff"), Single)
            If colList.Contains("Short Cutoff") Then mfShortCutoff = CType(colList.Item("Short Cutoff"), Single)
            If colList.Contains("Filter Type") Then mbTargetCutoff = CType(colList.Item("Filter Type"), Boolean)

            ' Marks the settings as changed now.
            mdSettingsDate = Now
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads another consensus block's inputs, settings and matrices into this block. When
    ''' asStrategy is Nothing, it uses the base strategy with asBaseUniqueID; otherwise it uses the
    ''' strategy and ID at nIndex. With bSaveSettings it then writes everything into the base
    ''' strategy file under this block's own ID. The Finally block restores the ID and path even
    ''' after an error.
    ''' </summary>
    Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
        Const sPROCEDURE As String = "SetBlocks"
        Dim sNativeStack As String = String.Empty
        Dim sUniqueID As String = msUniqueID
        Dim sPath As String = msStrategyPath

        Try
            Dim sStrategyName As String
            Dim sConsensusID As String
            Dim sTestPath As String
            Dim oConn As CADOConnection
            Dim oIni As CIni

            Dim bLongExists As Boolean
            Dim bShortExists As Boolean

            If asStrategy Is Nothing Then
                'OTM
                sStrategyName = sBaseStrategy
                sConsensusID = asBaseUniqueID(nIndex)
            Else
                'OTW

                sStrategyName = asStrategy(nIndex)
                sConsensusID = asUniqueID(nIndex)
            End If
            ' Example: strategy name "Trend" gives AppPath & "\Strategies\Trend.ots".
            sTestPath = AppPath & "\Strategies\" & sStrategyName & ".ots"

            'Load matrices into the block:
            ' The swap must come before LoadInputs and the CIni below, which read msUniqueID and
            ' msStrategyPath.
            msUniqueID = sConsensusID
            msStrategyPath = sTestPath

            'Load the configuration of this block from the consensus block, and not from the newly added one!:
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
                                    "Data Source=" & sTestPath, "")
            oConn.Open()
            LoadInputs(oConn)
            oConn.Close()
            oConn.Dispose()

            ' msVBARootName is not rebuilt here, so the scripts deleted are those named for this
            ' block in the base strategy.
            CStrategyManager.DeleteScriptsOfThisBlock(sBaseStrategy, msVBARootName)

            oIni = New CIni(sTestPath, msUniqueID, "", Nothing)
            ApplySettings(oIni, False)

            InitMatrices(sTestPath, oIni)
            InitializeNetworksFromDB(oIni)
            oIni.Dispose()

            Dim sFileTo As String = msVBARootName & "Input"
            ' Nothing for both target scripts, so only the input script is written.
            SaveInputScripts(mdtNNInputs, Nothing, Nothing, msVBARootName, sFileTo, sBaseStrategy, modAITypes.enuAIType.enuFuzzyLogic, True, True)

            ' The matrix tables are needed in memory only when saving, because SaveSettings with
            ' bReSave copies them through CopyMatrices.
            If bSaveSettings = True Then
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
                moLongMatrix.CheckMatrixExistance(oConn, msUniqueID, bLongExists, bShortExists)
                If bLongExists Then
                    moLongMatrix.LoadDataTables(oConn, True, msUniqueID, mdtMatrixL, mdtGridL, mdtOutputGridL, mdtCertaintyL, madtStatsL)
                End If
                If bShortExists Then
                    moShortMatrix.LoadDataTables(oConn, False, msUniqueID, mdtMatrixS, mdtGridS, mdtOutputGridS, mdtCertaintyS, madtStatsS)
                End If
                oConn.Close()
                oConn.Dispose()
            End If

            ' The ID and path are restored before DeleteSettings and SaveSettings, so they act on
            ' this block's own tables.
            msUniqueID = sUniqueID
            msStrategyPath = sPath

            'IMPORTANT: Only resave if not in Edit mode, at runtime!:
            If bSaveSettings = True Then
                sTestPath = AppPath & "\Strategies\" & sBaseStrategy & ".ots"
                ' Drops the old tables first, so the save writes a fresh copy of the loaded
                ' configuration.
                DeleteSettings(sTestPath)
                SaveSettings(sTestPath, True)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        Finally
            msUniqueID = sUniqueID
            msStrategyPath = sPath
        End Try
    End Sub

    ''' <summary>
    ''' Acts only on system plots. It reads input values, scores every record up to nStartRec +
    ''' nNumRec - 1 for each enabled side, and draws the long scores in green and the short scores
    ''' in red. The bounds of each line are the lowest and highest score found.
    ''' </summary>
    Public Overrides Sub Plot(sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As TypeAnalyzeSettings)
        Const sPROCEDURE As String = "Plot"

        Dim sNativeStack As String = String.Empty

        Try
            Dim abSignals(,) As Boolean
            Dim afSignals(,) As Single

            Dim afTopBuffer() As Single
            Dim afBottomBuffer() As Single
            Dim afLongIndicators() As Single
            Dim afShortIndicators() As Single
            Dim afPlotSignals() As Single
            Dim anLongScores() As Short
            Dim anShortScores() As Short

            Dim bLongSignals As Boolean
            Dim bShortSignals As Boolean

            Dim fMin As Single
            Dim fMax As Single
            Dim nIndex As Integer
            Dim tOptimizeSettings As TypeAnalyzeSettings

            If oPlot.PlotType <> enuPlotType.enuPlotTypeSystem _
                Then Exit Sub

            ' The arrays are sized up to the last record, so they are indexed by absolute record
            ' number.
            ReDim anLongScores(nStartRec + nNumRec - 1)
            ReDim anShortScores(nStartRec + nNumRec - 1)
            ReDim afLongIndicators(nStartRec + nNumRec - 1)
            ReDim afShortIndicators(nStartRec + nNumRec - 1)

            ' Both flags come from the long matrix's TrainFor. Training for both sides enables
            ' both lines; training for one side hides the other.
            bLongSignals = (moLongMatrix.TrainFor <> CMatrix.enuTrainFor.enuShort)
            bShortSignals = (moLongMatrix.TrainFor <> CMatrix.enuTrainFor.enuLong)

            Call modAIUtils.UploadData(mcolInputs, oDP, nStartRec, nNumRec, msVBARootName & "Input", afSignals, abSignals, modAITypes.enuAIType.enuFuzzyLogic, False, mcolTimeframes, Nothing, Nothing)

            If bLongSignals And Not (afSignals Is Nothing) Then
                Call AssignScore(True, CType(oDP, ZenveLor.INSDP), nStartRec, nNumRec, Nothing, Nothing, anLongScores, afLongIndicators, afSignals, abSignals, oSymbol, Nothing, tOptimizeSettings)

                ReDim afPlotSignals(nStartRec + nNumRec - 1)
                ReDim afBottomBuffer(nStartRec + nNumRec - 1)
                ReDim afTopBuffer(nStartRec + nNumRec - 1)
                ' Starting at 100 and 0 lets the loop tighten the bounds to the actual scores.
                ' Example: scores 20, 55 and 40 give bounds 20 and 55. Records before nStartRec
                ' keep the 0 set by ReDim, so when nStartRec > 0 the lower bound is 0.
                fMin = 100
                fMax = 0
                For nIndex = 0 To nStartRec + nNumRec - 1
                    afPlotSignals(nIndex) = anLongScores(nIndex)
                    fMin = Math.Min(fMin, anLongScores(nIndex))
                    fMax = Math.Max(fMax, anLongScores(nIndex))
                Next nIndex
                For nIndex = 0 To nStartRec + nNumRec - 1
                    afBottomBuffer(nIndex) = fMin
                    afTopBuffer(nIndex) = fMax
                Next nIndex
                Call oPlot.PlotFullIndicator(nStartRec, nStartRec + nNumRec - 1, afPlotSignals, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Green), enuLineStyle.enuLineStyleSolid, 1, afBottomBuffer, afTopBuffer)
            End If

            If bShortSignals And Not (afSignals Is Nothing) Then
                Call AssignScore(False, CType(oDP, ZenveLor.INSDP), nStartRec, nNumRec, Nothing, Nothing, anShortScores, afShortIndicators, afSignals, abSignals, oSymbol, Nothing, tOptimizeSettings)

                ReDim afPlotSignals(nStartRec + nNumRec - 1)
                ReDim afBottomBuffer(nStartRec + nNumRec - 1)
                ReDim afTopBuffer(nStartRec + nNumRec - 1)
                fMin = 100
                fMax = 0
                For nIndex = 0 To nStartRec + nNumRec - 1
                    afPlotSignals(nIndex) = anShortScores(nIndex)
                    fMin = Math.Min(fMin, anShortScores(nIndex))
                    fMax = Math.Max(fMax, anShortScores(nIndex))
                Next nIndex
                For nIndex = 0 To nStartRec + nNumRec - 1
                    afBottomBuffer(nIndex) = fMin
                    afTopBuffer(nIndex) = fMax
                Next nIndex
                Call oPlot.PlotFullIndicator(nStartRec, nStartRec + nNumRec - 1, afPlotSignals, System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Red), enuLineStyle.enuLineStyleSolid, 1, afBottomBuffer, afTopBuffer)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' A plain left click (button 1, shift 0) calls DoAssistant. Left click with shift 1 probes the
    ''' record lRec. Any other combination does nothing.
    ''' </summary>
    Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, sStrategyID As String, sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
        Const sPROCEDURE As String = "ClickVote"

        Dim sNativeStack As String = String.Empty

        Try
            If nButton = 1 And nShift = 0 Then
                Call DoAssistant(oDP, oResult)
            ElseIf nButton = 1 And nShift = 1 Then
                Call DoVoteProbe(oDP, oSignals, lRec, oSymbol, oResult)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        Const sPROCEDURE As String = "ClickTrack"

        Dim sNativeStack As String = String.Empty

        ' No body beyond the error handler; clicks on tracks have no effect.
        Try
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the input tables and their joined dataset, the same three objects that LoadInputs
    ''' disposes before it loads new ones.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Const sPROCEDURE As String = "Dispose"

        Dim sNativeStack As String = String.Empty

        Try
            'Dispose table objects:
            If Not (mdtNNInputs Is Nothing) Then
                mdtNNInputs.Dispose()
            End If
            If Not (mdtSystemParams Is Nothing) Then
                mdtSystemParams.Dispose()
            End If
            If Not (mdsData Is Nothing) Then
                mdsData.Dispose()
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs one pass of the analysis cycle. The initialize pass resets collection and starts the
    ''' timer. Collection passes store samples, training passes fit the matrices, and the finalize
    ''' pass marks collection done. The analyze pass scores bars and caches the result. dStartOfCalc
    ''' is Static, so it keeps its value between the initialize and finalize calls.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
        Const sPROCEDURE As String = "Analyze"

        Static dStartOfCalc As Date
        Dim sNativeStack As String = String.Empty

        Try
            Dim bUseValues As Boolean
            Dim tPass As enuNeuralNetworkPass
            Dim sTimeframe As String

            ' With neither Collect nor Retrain set, a collection pass is treated as an analyze
            ' pass.
            tPass = tSettings.nPass
            If mbCollect = False And mbRetrain = False _
                    And tPass = enuNeuralNetworkPass.enuCollectData Then
                tPass = enuNeuralNetworkPass.enuAnalyze
            End If

            ' And binds tighter than Or. The pass is skipped when there are no inputs, or when
            ' neither flag is set and the pass is not analyze. Example: both flags False and a
            ' Train pass means exit; an Analyze pass with one input continues.
            If mcolInputs.Count < 1 Or (mbCollect = False And mbRetrain = False) And tPass <> enuNeuralNetworkPass.enuAnalyze _
                Then Exit Sub

            Select Case tPass
                Case enuNeuralNetworkPass.enuCollectDataInitialize
                    Call InitializeDataCollection()
                    dStartOfCalc = Now
                Case enuNeuralNetworkPass.enuTrainPerSymbol
                    Call TrainPerSymbol(oSymbol)
                Case enuNeuralNetworkPass.enuCollectData
                    Call PerformDataCollection(oDP, lStartRec, lNumRec, tSettings, oSymbol, oResult, oSignals)
                Case enuNeuralNetworkPass.enuCollectDataFinalize
                    mbDataCollectionComplete = True
                    ' The total elapsed time is logged in whole seconds; a 90 second collection
                    ' logs 90.
                    Log(TL("Data collection complete: %1 sec.", CInt(Now.Subtract(dStartOfCalc).TotalSeconds)))
                Case enuNeuralNetworkPass.enuTrain
                    Call Train()
                Case enuNeuralNetworkPass.enuAnalyze
                    'Initial Pass: move original signals into buffers for evaluation in voting rules
                    'Second Pass is performed in ClickTrack() of rules

                    If oSignals Is Nothing Then
                        ' Example key: symbol "XYZ", periodicity value 2 and compression 1 give
                        ' "XYZ;2;1".
                        sTimeframe = oDP.Symbol & ";" & CInt(nPeriodicity) & ";" & nCompression.ToString()
                        ' A cached pair counts as current only when all three dictionaries hold
                        ' the key and the stored date equals the date of record lNumRec - 1.
                        bUseValues = mcolLongScoreValues.ContainsKey(sTimeframe) AndAlso mcolShortScoreValues.ContainsKey(sTimeframe) AndAlso mcolScoreLastDate.ContainsKey(sTimeframe) AndAlso mcolScoreLastDate.Item(sTimeframe) = oDP.Date(lNumRec - 1)
                        If bUseValues Then
                            anScoreLong = mcolLongScoreValues.Item(sTimeframe)
                            anScoreShort = mcolShortScoreValues.Item(sTimeframe)
                        End If
                    End If

                    If Not bUseValues Then
                        Call Score(oDP, lStartRec, lNumRec, tSettings, oSignals, nPeriodicity, oSymbol, enuSignals.enuSignalsNone, 0, 0, Nothing, anScoreLong, anScoreShort)

                        If oSignals Is Nothing Then
                            ' Remove, then Add, because Dictionary.Add throws on a key that
                            ' already exists. When oSignals is not Nothing, nothing is stored, so
                            ' sTimeframe being unset there does no harm.
                            If mcolLongScoreValues.ContainsKey(sTimeframe) Then
                                mcolLongScoreValues.Remove(sTimeframe)
                            End If
                            mcolLongScoreValues.Add(sTimeframe, anScoreLong)
                            If mcolShortScoreValues.ContainsKey(sTimeframe) Then
                                mcolShortScoreValues.Remove(sTimeframe)
                            End If
                            mcolShortScoreValues.Add(sTimeframe, anScoreShort)
                            If mcolScoreLastDate.ContainsKey(sTimeframe) Then
                                mcolScoreLastDate.Remove(sTimeframe)
                            End If
                            mcolScoreLastDate.Add(sTimeframe, oDP.Date(lNumRec - 1))
                        End If
                    End If
            End Select
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

#Region "VBA Scripts"
    Public Overrides ReadOnly Property VBAScriptNotifyName() As String
        Get
            Const sPROCEDURE As String = "VBAScriptNotifyName"

            Dim sNativeStack As String = String.Empty

            Try
                ' The block's fixed name is used as the script notification name.
                Return Name()
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property VBAScriptNotifyPriority() As ZenveLor.enumNotifyPriority
        Get
            Const sPROCEDURE As String = "VBAScriptNotifyPriority"

            Dim sNativeStack As String = String.Empty

            Try
                Return ZenveLor.enumNotifyPriority.enuMedium
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Overrides Sub VBAScriptDeleted(ByVal nType As ZenveLor.enumVBAScriptType, ByVal sProgID As String)
        Const sPROCEDURE As String = "VBAScriptDeleted"

        Dim sNativeStack As String = String.Empty

        ' No body beyond the error handler. The block's scripts are rewritten by LoadSettings,
        ' EditSettingsEx and SetBlocks instead.
        Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub VBAScriptChanged(ByRef anType() As ZenveLor.enumVBAScriptType, ByRef asProgID() As String)
        Const sPROCEDURE As String = "VBAScriptChanged"

        Dim sNativeStack As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    Public Overrides Sub VBAScriptChangedFinalCall()
        Const sPROCEDURE As String = "VBAScriptChangedFinalCall"

        Dim sNativeStack As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Rebuilds stops and inputs, then loads every scalar setting with its default. Example: a new
    ''' block with no keys gets Train True, collection off and a target parameter of 20. The date
    ''' window gets its reset values, start today and end 1/1/1970.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni, ByVal bInitStops As Boolean)
        Call InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, bInitStops)
        Call InitInputs(mdtNNInputs, mdtSystemParams, modAITypes.enuAIType.enuFuzzyLogic, False, mcolInputs)

        Dim fScoreCutoff As Single = oIni.LoadData("ScoreCutoff", "Value", 0.0#)
        mfLongCutOff = oIni.LoadData("LongCutoff", "Value", fScoreCutoff)
        mfShortCutoff = oIni.LoadData("ShortCutoff", "Value", fScoreCutoff)
        mbTargetCutoff = oIni.LoadData("TargetCutoff", "Value", False)
        ' Defaults to True, so a new block asks for training.
        mbRetrain = oIni.LoadData("Train", "Value", True)
        mnTargetType = oIni.LoadData("TargetType", "Value", 0)
        mdTrainDateStart = oIni.LoadData("Samples", "StartDate", Today)
        mdTrainDateEnd = oIni.LoadData("Samples", "EndDate", #1/1/1970#)
        mbShowLongSettings = oIni.LoadData("Settings", "ShowLong", True)
        mfTargetParameter = oIni.LoadData("Settings", "TargetParameter", 20)
        msVBATargetLong = oIni.LoadData("Settings", "VBATargetLong", "")
        msVBATargetshort = oIni.LoadData("Settings", "VBATargetShort", "")
        mbCollect = oIni.LoadData("Samples", "Collect", False)
        mbDataCollectionComplete = oIni.LoadData("Samples", "Collected", False)
    End Sub

End Class
