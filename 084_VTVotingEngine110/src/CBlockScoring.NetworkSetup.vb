' Sets up and drives a neural-network scoring block that keeps one network for long trades and one
' for short trades. Settings come from an INI object into class fields and into both networks, and
' the two networks mostly share the same keys. Per-block input and system-parameter tables are
' created when absent, checked against a fixed schema and loaded into DataTables joined into one
' DataSet. Analyze sends each pass of the caller to collection, training or scoring. On plain
' scoring runs it caches the long and short score arrays per symbol and timeframe and reuses them
' while the last bar's date is unchanged. Exceptions accepted by modOTError.FilterNativeException
' are logged, together with any native details the filter supplies.
Imports System.Collections.Generic
Imports ZenveLor
Imports VTNeuralNetworkSolver110
Imports VelnoMex
Imports System.IO.File
Imports System.Math
Imports VTGraphs110
Imports VTLanguage110
Imports VTGeneticAlgorithmSolver110
Imports VTEditor110
Imports VTStops110
Imports VTIndicators110
Imports VTReportingEngine110
Imports QuareRo
Imports System.Runtime.Serialization

Partial Public Class CBlockScoring
    Inherits CStrategyBlockBase
    Implements ISerializable, IDisposable

    ' Table Names
    Private Const INPUTS_TABLE As String = "_NNInputs"
    ''' <summary>
    ''' Both table names are appended to msUniqueID, so each block instance reads and writes its own
    ''' pair of tables in the strategy database.
    ''' </summary>
    Private Const SYSTEMPARAMS_TABLE As String = "_SystemParams"

    ' Indicator Parameters
    Private msStrategyPath As String
    ''' <summary>
    ''' Only loaded when the network is not Global; otherwise it keeps its previous value.
    ''' </summary>
    Private msSelectedSymbol As String
    ''' <summary>
    ''' Only loaded when the network is Dynamic.
    ''' </summary>
    Private mdSelectedDate As Date
    ''' <summary>
    ''' Only loaded when the network uses clustering.
    ''' </summary>
    Private mnSelectedIndividual As Integer
    ''' <summary>
    ''' Filled by modAIUtils.InitInputs; Analyze does nothing while it holds fewer than two entries.
    ''' </summary>
    Private mcolInputs As Collection

    ' Stops
    Private moStops As CBlockStops
    ''' <summary>
    ''' Handed to modAIUtils.InitStops together with the stop fields and mbTradePlan whenever
    ''' settings are applied.
    ''' </summary>
    Private moTradePlans As CBlockTradePlans
    Private mbTradePlan As Boolean

    ' Training Settings
    Private mdTrainDateStart As Date
    ''' <summary>
    ''' If the INI lacks the keys, the start date defaults to today and the end date to 1/1/1970.
    ''' </summary>
    Private mdTrainDateEnd As Date

    ' Trade Cutoff Parameters
    Private mfLongCutoff As Single
    ''' <summary>
    ''' Both cutoffs fall back to the shared ScoreCutoff value when their own INI keys are absent.
    ''' </summary>
    Private mfShortCutoff As Single

    ' Neural Networks
    Private mbRetrain As Boolean
    ''' <summary>
    ''' One target type is read for the block and, per the loader's note, applies to both global and
    ''' local training.
    ''' </summary>
    Private mnTargetType As CNeuralNetwork.enuTargetType
    Private mbShowLongSettings As Boolean
    ''' <summary>
    ''' Read from the IgnoreNewSamples key in LoadINISettings.
    ''' </summary>
    Private mnIgnoreSamples As Integer
    Private mbLogScore As Boolean

    ' Custom Target
    Private mfTargetParameter As Single
    Private msVBATargetLong As String
    ''' <summary>
    ''' Loaded both in ApplySettings and LoadINISettings from the same keys, so the value from the
    ''' most recent call is the one kept.
    ''' </summary>
    Private msVBATargetshort As String

    ''' <summary>
    ''' Together with mbRetrain this decides which passes Analyze acts on; with both False only
    ''' analyze passes do work.
    ''' </summary>
    Private mbCollect As Boolean
    Private mbTargetCutoff As Boolean
    ''' <summary>
    ''' Defaults to 1 when the INI has no TickMultiplier entry.
    ''' </summary>
    Private mfTickMultiplier As Single

    ''' <summary>
    ''' These three objects are released and replaced together in LoadInputs and released in
    ''' Dispose.
    ''' </summary>
    Private mdtNNInputs As DataTable
    Private mdtSystemParams As DataTable
    ''' <summary>
    ''' Holds the inputs table and the system-parameters table, joined on their Number column.
    ''' </summary>
    Private mdsData As DataSet

    ' Stops
    Private moStopNBar As CStopBase
    ''' <summary>
    ''' Passed with moStopNBar to modAIUtils.InitStops.
    ''' </summary>
    Private moStopNPP As CStopBase

    ' Clustering
    Private mnClusterMethod As enuClusterMethod

    ' Neural Networks
    Private moLongNN As CNeuralNetwork
    ''' <summary>
    ''' Configured from the same INI keys as the long network, except the network-shape keys that
    ''' carry a "Short" suffix.
    ''' </summary>
    Private moShortNN As CNeuralNetwork

    ' Add stuff for saving values between one bar to another more efficient
    Private mcolLongNNScoreValues As Dictionary(Of String, Int16())
    Private mcolShortNNScoreValues As Dictionary(Of String, Int16())
    ''' <summary>
    ''' Holds the date of the last bar scored for each key; a new bar changes that date and forces a
    ''' fresh Score call.
    ''' </summary>
    Private mcolNNScoreLastDate As Dictionary(Of String, Date)

    ''' <summary>
    ''' Reacts to no track clicks: the Try body is empty, so the method returns at once.
    ''' </summary>
    Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
        ' Passed to the exception filter and appended after the managed stack in the logged text.
        Dim sNativeErrorInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Releases only the three ADO.NET tables; the networks, stops and score caches stay untouched.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeErrorInfo As String = String.Empty

        Try
            If (mdtNNInputs IsNot Nothing) Then
                mdtNNInputs.Dispose()
            End If
            If (mdtSystemParams IsNot Nothing) Then
                mdtSystemParams.Dispose()
            End If
            If (mdsData IsNot Nothing) Then
                mdsData.Dispose()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Acts on the pass in tSettings.nPass. On the usual analyze pass it returns cached score
    ''' arrays or fills anScoreLong and anScoreShort through Score.
    ''' </summary>
    Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short,
                                 ByVal lStartRec As Int32, ByVal lNumRec As Int32, ByVal bOptimize As Boolean,
                                 ByRef tSettings As TypeAnalyzeSettings,
                                 ByVal oSymbol As INSSymbol,
                                 ByVal oResult As CVotingResultBase,
                                 ByRef oSignals As CVotingSignalsBase,
                                 ByRef anScoreLong As Int16(),
                                 ByRef anScoreShort As Int16())
        Dim sNativeErrorInfo As String = String.Empty

        Dim bLoadedLastValues As Boolean
        Dim nPass As enuNeuralNetworkPass
        Dim sFileKey As String

        Try

            nPass = tSettings.nPass
            ' With collection and retraining both off, a collect pass becomes an analyze pass so
            ' the block still scores. The check that follows exits when there are fewer than two
            ' inputs, or when both flags are off and the pass is still not analyze.
            If Not mbCollect And Not mbRetrain And nPass = enuNeuralNetworkPass.enuCollectData Then nPass = enuNeuralNetworkPass.enuAnalyze

            ' Is there data to analyze?
            If mcolInputs.Count < 2 Or (Not mbCollect And Not mbRetrain And nPass <> enuNeuralNetworkPass.enuAnalyze) Then Exit Sub

            ' What is the pass through the data
            Select Case nPass
                ' Each case handles a single pass; the caller decides the order in which the
                ' passes arrive.
                Case enuNeuralNetworkPass.enuCollectDataInitialize
                    InitializeDataCollection()

                Case enuNeuralNetworkPass.enuTrainPerSymbol
                    TrainPerSymbol(oSymbol)

                Case enuNeuralNetworkPass.enuCollectData
                    PerformDataCollection(oDP, lStartRec, lNumRec, tSettings, oSymbol, oResult, oSignals)

                ' The finalize pass needs no work in this block.
                Case enuNeuralNetworkPass.enuCollectDataFinalize
                    Exit Sub

                Case enuNeuralNetworkPass.enuTrain
                    Train()

                Case enuNeuralNetworkPass.enuAnalyze ' Most common pass
                    ' The cache applies only when no signals object is supplied; with one, Score
                    ' always runs and the cache is neither read nor written.
                    If oSignals Is Nothing Then
                        ' Joining the enum with & gives its numeric value, so symbol "ABC", a
                        ' periodicity of value 2 and compression 5 give the key "ABC;2;5".
                        sFileKey = oDP.Symbol & ";" & nPeriodicity & ";" & nCompression.ToString
                        ' Hit only if all three dictionaries have the key and the stored date
                        ' equals the date of the last bar in this request, oDP.Date(lNumRec - 1).
                        bLoadedLastValues = (mcolLongNNScoreValues.ContainsKey(sFileKey) AndAlso mcolShortNNScoreValues.ContainsKey(sFileKey) AndAlso mcolNNScoreLastDate.ContainsKey(sFileKey) AndAlso mcolNNScoreLastDate(sFileKey) = oDP.Date(lNumRec - 1))

                        If bLoadedLastValues Then
                            ' Assign values previously computed, this is already a fact that previously we do matching of sFilekey and dates so algo was already validated.
                            anScoreLong = mcolLongNNScoreValues(sFileKey)
                            anScoreShort = mcolShortNNScoreValues(sFileKey)
                        End If
                    End If

                    ' When oSignals was supplied, bLoadedLastValues keeps its default False, so
                    ' this branch always runs.
                    If Not bLoadedLastValues Then

                        ' Score! The meat of the strategy
                        Score(oDP, lStartRec, lNumRec, tSettings, oSignals, nPeriodicity, oSymbol, Nothing, Nothing, Nothing, Nothing, anScoreLong, anScoreShort)


                        ' sFileKey is only set when oSignals is Nothing, so storing results is
                        ' limited to that same case.
                        If oSignals Is Nothing Then

                            ' Remove before Add because Dictionary.Add throws on an existing key;
                            ' this replaces a stale entry with the fresh arrays.
                            If (mcolLongNNScoreValues.ContainsKey(sFileKey)) Then
                                mcolLongNNScoreValues.Remove(sFileKey)
                            End If
                            mcolLongNNScoreValues.Add(sFileKey, anScoreLong)

                            If (mcolShortNNScoreValues.ContainsKey(sFileKey)) Then
                                mcolShortNNScoreValues.Remove(sFileKey)
                            End If
                            mcolShortNNScoreValues.Add(sFileKey, anScoreShort)

                            If (mcolNNScoreLastDate.ContainsKey(sFileKey)) Then
                                mcolNNScoreLastDate.Remove(sFileKey)
                            End If
                            ' Storing the last bar's date lets the next call with the same key and
                            ' the same last date skip Score.
                            mcolNNScoreLastDate.Add(sFileKey, oDP.Date(lNumRec - 1))
                        End If
                    End If

            End Select

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the block's Name() as its notification name.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyName As String
        Get
            Dim sNativeErrorInfo As String = String.Empty

            Try
                Return Name()
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Always reports enuHighest2 as the notification priority.
    ''' </summary>
    Public Overrides ReadOnly Property VBAScriptNotifyPriority As enumNotifyPriority
        Get
            Dim sNativeErrorInfo As String = String.Empty

            Try
                Return enumNotifyPriority.enuHighest2
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Reacts to no script deletion: the Try body is empty.
    ''' </summary>
    Public Overrides Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgID As String)
        Dim sNativeErrorInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Reacts to no script change: the Try body is empty.
    ''' </summary>
    Public Overrides Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String)
        Dim sNativeErrorInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing on the final script-change call.
    ''' </summary>
    Public Overrides Sub VBAScriptChangedFinalCall()
        Dim sNativeErrorInfo As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
        End Try

    End Sub

#Region " Neural Network Methods "

    ''' <summary>
    ''' Copies block-level settings from the INI object into fields after setting up the stops and
    ''' the inputs structure. Each LoadData call gives a section, a key and a default value of the
    ''' field's type.
    ''' </summary>
    Private Sub ApplySettings(ByVal oIni As CIni, ByVal bInitStops As Boolean)

        ' Set the stops
        modAIUtils.InitStops(oIni, msStrategyPath, moTradePlans, moStops, moStopNBar, moStopNPP, mbTradePlan, bInitStops)

        ' Initialize inputs data structure
        modAIUtils.InitInputs(mdtNNInputs, mdtSystemParams, modAITypes.enuAIType.enuNeuralNetwork, False, mcolInputs)

        ' Which trades do we take
        Dim fScoreCutoff As Single = oIni.LoadData("ScoreCutoff", "Value", 0.0)
        ' ScoreCutoff is given as the default for both sides. For example, ScoreCutoff 0.3 with
        ' only LongCutoff 0.5 present gives a long cutoff of 0.5 and a short cutoff of 0.3.
        mfLongCutoff = oIni.LoadData("LongCutoff", "Value", fScoreCutoff)
        mfShortCutoff = oIni.LoadData("ShortCutoff", "Value", fScoreCutoff)

        ' Target settings
        mbTargetCutoff = oIni.LoadData("TargetCutoff", "Value", False)
        ' TickMultiplier is read with a default of 1.
        mfTickMultiplier = oIni.LoadData("Settings", "TickMultiplier", 1)

        ' Live Training
        mbRetrain = oIni.LoadData("Train", "Value", True)
        ' Retraining defaults to on and sample collection to off.
        mbCollect = oIni.LoadData("Samples", "Collect", False)
        mnTargetType = oIni.LoadData("TargetType", "Value", CNeuralNetwork.enuTargetType.enuProfit) 'applies to global and local
        mdTrainDateStart = oIni.LoadData("Samples", "StartDate", Today)
        mdTrainDateEnd = oIni.LoadData("Samples", "EndDate", #1/1/1970#)
        mbShowLongSettings = oIni.LoadData("Settings", "ShowLong", True)
        mfTargetParameter = oIni.LoadData("Settings", "TargetParameter", 20)

        msVBATargetLong = oIni.LoadData("Settings", "VBATargetLong", "")
        msVBATargetshort = oIni.LoadData("Settings", "VBATargetShort", "")

        ' Cluster settings
        mnClusterMethod = oIni.LoadData("Settings", "ClusterMethod", enuClusterMethod.enuAverage)

    End Sub

    ''' <summary>
    ''' Checks that the existing tables have exactly the expected columns, types and keys. The
    ''' checks are combined with And rather than AndAlso, so every check runs even after one fails,
    ''' and any failure raises a single error.
    ''' </summary>
    Private Sub ValidateTables(ByVal oConn As CADOConnection)
        Dim bOK As Boolean

        ' Validate File Structure
        bOK = oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Number", OleDb.OleDbType.Integer)
        ' Text columns are also checked for their 255-character length.
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Measurement", OleDb.OleDbType.WChar, 255)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Symbol", OleDb.OleDbType.WChar, 255)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Timeframe", OleDb.OleDbType.Integer)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Dynamic", OleDb.OleDbType.Boolean)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Tolerance", OleDb.OleDbType.Integer)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Signal", OleDb.OleDbType.Integer)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & INPUTS_TABLE, "Type", OleDb.OleDbType.Integer)
        bOK = bOK And oConn.PrimaryKeyCheck(msUniqueID & INPUTS_TABLE, "Number")
        ' Exactly eight fields, Number through Type, matching the CREATE TABLE in
        ' CreateNNInputsTable.
        bOK = bOK And oConn.NumFieldCheck(msUniqueID & INPUTS_TABLE, 8)

        ' Validate Table Structure
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Number", OleDb.OleDbType.Integer)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Parameter", OleDb.OleDbType.Integer)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "ParameterName", OleDb.OleDbType.WChar, 255)
        bOK = bOK And oConn.FieldTypeCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Value", OleDb.OleDbType.Single)
        ' The parameters table has a composite key, so each input Number can hold many Parameter
        ' rows.
        bOK = bOK And oConn.PrimaryKeyCheck(msUniqueID & SYSTEMPARAMS_TABLE, "Number", "Parameter")
        ' Exactly four fields, matching CreateSystemParamsTable.
        bOK = bOK And oConn.NumFieldCheck(msUniqueID & SYSTEMPARAMS_TABLE, 4)

        ' Throw error on bad file structure
        If Not bOK Then
            ' Err.Raise surfaces as an exception to the caller, so a bad schema stops loading
            ' instead of using the tables.
            Err.Raise(-1, "CBlockScoring.ValidateTables", "The strategy database has an incorrect schema, and cannot be loaded!")
        End If

    End Sub

    ''' <summary>
    ''' Creates only the tables that are missing; tables that already exist are left as they are, so
    ''' their schema has to be checked separately by ValidateTables.
    ''' </summary>
    Private Sub CreateAllTables(ByVal oConn As CADOConnection, ByVal oIni As CIni)

        ' Create Inputs Table
        If Not oConn.TableExists(msUniqueID & INPUTS_TABLE) Then
            CreateNNInputsTable(oConn)
        End If

        ' Create additional parameters table
        If Not oConn.TableExists(msUniqueID & SYSTEMPARAMS_TABLE) Then
            CreateSystemParamsTable(oConn)
        End If

    End Sub

    ''' <summary>
    ''' Builds a training-data table named after the block with "_Data-L" for long or "_Data-S" for
    ''' short, using its own Jet OLE DB connection to the strategy file at msStrategyPath.
    ''' </summary>
    Private Sub CreateDataTable(ByVal nNumInputs As Integer, ByVal bLong As Boolean)
        Dim nIndex As Integer
        Dim Conn As New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msStrategyPath)
        Dim sSQL As String
        ' IIf returns Object, so CStr turns the chosen suffix back into a string; the hyphen in
        ' the name is why the table name is bracketed in the SQL.
        Dim sTable As String = msUniqueID & CStr(IIf(bLong, "_Data-L", "_Data-S"))

        ' Build SQL command
        sSQL = "CREATE TABLE [" & sTable
        sSQL = sSQL & "] ([Rec]                  INT NOT NULL, "
        sSQL = sSQL & "[Symbol]                TEXT(255) NOT NULL, "
        sSQL = sSQL & "[Date]                  DATE NOT NULL, "
        sSQL = sSQL & "[TargetDate]            DATE NOT NULL, "
        sSQL = sSQL & "[Target]                FLOAT NOT NULL, "
        ' One FLOAT column per input, between Target and Use; for example, nNumInputs = 3 adds
        ' Input1, Input2 and Input3.
        For nIndex = 1 To nNumInputs
            sSQL = sSQL & "[Input" & nIndex & "]   FLOAT NOT NULL, "
        Next
        sSQL = sSQL & "[Use]   INT NOT NULL, "

        sSQL = sSQL & "Primary Key ([Rec]))"

        ' Create table in database
        Conn.Open()
        ' The Finally closes the connection even if CREATE TABLE fails, for example when the table
        ' already exists; the exception still reaches the caller.
        Try
            Conn.ExecuteNonQuery(sSQL)
        Finally
            Conn.Close()
        End Try

        Conn = Nothing

    End Sub

    ''' <summary>
    ''' Uses the same table name as INPUTS_TABLE, and the same columns and types that ValidateTables
    ''' expects.
    ''' </summary>
    Private Sub CreateNNInputsTable(ByVal oConn As CADOConnection)
        Dim sSQL As String

        ' Generate and run table creation statement
        sSQL = "CREATE TABLE [" & msUniqueID & "_NNInputs] ("
        sSQL = sSQL & "[Number]             INT NOT NULL, "
        sSQL = sSQL & "[Measurement]         TEXT(255) NOT NULL, "
        sSQL = sSQL & "[Symbol]              TEXT(255) NOT NULL, "
        sSQL = sSQL & "[Timeframe]           INT NOT NULL, "
        sSQL = sSQL & "[Dynamic]             BIT NOT NULL, "
        sSQL = sSQL & "[Tolerance]           INT NOT NULL, "
        sSQL = sSQL & "[Signal]              INT NOT NULL, "
        sSQL = sSQL & "[Type]                INT NOT NULL, "
        sSQL = sSQL & "Primary Key ([Number]))"
        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' The column types match what ValidateTables checks; Value is SINGLE to match
    ''' OleDbType.Single.
    ''' </summary>
    Private Sub CreateSystemParamsTable(ByVal oConn As CADOConnection)
        Dim sSQL As String

        ' Generate and run table creation statement
        sSQL = "CREATE TABLE [" & msUniqueID & "_SystemParams] ("
        sSQL = sSQL & "[Number]             INT NOT NULL, "
        sSQL = sSQL & "[Parameter]           INT NOT NULL, "
        sSQL = sSQL & "[ParameterName]       TEXT(255) NOT NULL, "
        sSQL = sSQL & "[Value]               SINGLE NOT NULL, "
        sSQL = sSQL & "Primary Key ([Number], [Parameter]))"
        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Replaces an indicator's stored parameters: first deletes every row with this name, then
    ''' inserts one row per parameter with its 0-based index. An indicator with two parameters
    ''' yields rows with Parameter 0 and 1.
    ''' </summary>
    Private Sub AddInputParameter(ByVal oConnection As CADOConnection, ByVal oIndicator As IZalviRo, ByVal sName As String)
        Dim nIndex As Integer
        Dim sSQL As String
        Dim fValue As Single

        ' Add Indicator to Parameters table
        sSQL = "DELETE FROM [" & msUniqueID & "_Parameters] WHERE [Name]='" & modDBUtils.SQLFixup(sName) & "'"
        oConnection.ExecuteNonQuery(sSQL)
        For nIndex = 0 To oIndicator.NumParameters - 1
            fValue = oIndicator.ParameterValue(nIndex)
            sSQL = "INSERT INTO [" & msUniqueID & "_Parameters] ([Name], [Parameter], [ParameterName], [Value]) VALUES ('"
            sSQL = sSQL & modDBUtils.SQLFixup(sName) & "', "
            sSQL = sSQL & nIndex & ", '"
            sSQL = sSQL & modDBUtils.SQLFixup(oIndicator.ParameterName(nIndex)) & "', "
            ' The Single value is written through modDBUtils.NumericToUS rather than being
            ' concatenated directly.
            sSQL = sSQL & modDBUtils.NumericToUS(fValue) & ")"
            oConnection.ExecuteNonQuery(sSQL)
        Next

    End Sub

    ''' <summary>
    ''' Reloads the inputs and system-parameter tables from the database and rebuilds their join,
    ''' releasing any tables loaded earlier.
    ''' </summary>
    Private Sub LoadInputs(ByVal oConnection As CADOConnection)

        'Clean previously loaded tables
        If (mdtNNInputs IsNot Nothing) Then
            mdtNNInputs.Dispose()
        End If
        If (mdtSystemParams IsNot Nothing) Then
            mdtSystemParams.Dispose()
        End If
        If (mdsData IsNot Nothing) Then
            mdsData.Dispose()
        End If

        ' Load Tables from Database
        mdtNNInputs = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_NNInputs] ORDER BY Number ASC", msUniqueID & INPUTS_TABLE)
        ' Sorted by Number and then Parameter so each input's parameters follow their index order.
        mdtSystemParams = oConnection.GetDataTable("SELECT * FROM [" & msUniqueID & "_SystemParams] ORDER BY Number ASC, Parameter ASC", msUniqueID & SYSTEMPARAMS_TABLE)

        ' Create join
        mdsData = CADOConnection.ConnectTables("Parameters", mdtNNInputs, "Number", mdtSystemParams, "Number")

    End Sub

    ''' <summary>
    ''' Creates each network only if it does not exist yet, so repeated calls reconfigure the
    ''' existing networks rather than replacing them. Both get msStrategyPath as their path before
    ''' their settings are loaded.
    ''' </summary>
    Private Sub InitNetworks(ByVal sPath As String, ByVal oIni As CIni)

        ' Get neural network settings
        If moLongNN Is Nothing Then moLongNN = New CNeuralNetwork
        moLongNN.Path = msStrategyPath
        LoadINISettings(moLongNN, oIni, True)

        ' Get neural network settings
        If moShortNN Is Nothing Then moShortNN = New CNeuralNetwork
        moShortNN.Path = msStrategyPath
        LoadINISettings(moShortNN, oIni, False)

    End Sub

    ''' <summary>
    ''' Loads one network's settings. Only the network-shape and learning keys carry the "Long" or
    ''' "Short" suffix, for example HiddenNeuronsLong. Convergence, training-period, dynamic,
    ''' cluster and preprocessing keys are shared by both networks. It also sets several class
    ''' fields, so running it for both networks loads those fields twice.
    ''' </summary>
    Public Sub LoadINISettings(ByRef oNN As CNeuralNetwork, ByVal oIni As CIni, ByVal bLong As Boolean)
        Dim sNativeErrorInfo As String = String.Empty

        Try
            ' IIf returns Object, which is converted to String here to form the key suffix.
            Dim sNL As String = IIf(bLong, "Long", "Short")

            ' Network Settings
            oNN.Automatic = oIni.LoadData("Settings", "Automatic" & sNL, True)
            oNN.Inputs = oIni.LoadData("Settings", "Inputs" & sNL, 0)
            oNN.ExtraLayer = oIni.LoadData("Settings", "ExtraLayer" & sNL, False)
            oNN.TransferFunction = oIni.LoadData("Settings", "TransferFunction" & sNL, CNeuralNetwork.enuTransferFunction.enuHyperbolicTangent)
            oNN.HiddenNeurons = oIni.LoadData("Settings", "HiddenNeurons" & sNL, 10)
            ' The second hidden layer's size is stored under HiddenNeuronsExtra plus the suffix.
            oNN.HiddenNeuronsTwo = oIni.LoadData("Settings", "HiddenNeuronsExtra" & sNL, 10)
            oNN.MaxSamples = oIni.LoadData("Settings", "MaxSamples" & sNL, 1000)
            oNN.Adaptive = oIni.LoadData("Settings", "Adaptive" & sNL, True)
            oNN.LearningRate = oIni.LoadData("Settings", "LearningRate" & sNL, 0.005)
            oNN.Momentum = oIni.LoadData("Settings", "Momentum" & sNL, 0.75)
            oNN.MaxError = oIni.LoadData("Settings", "MaxError" & sNL, 5)
            ' OutlierStDev has no suffix, so both networks read the same value.
            oNN.OutlierStDev = oIni.LoadData("Settings", "OutlierStDev", 5)

            ' Convergence Settings
            oNN.Epochs = oIni.LoadData("Convergence", "Epochs", 300)
            oNN.Precision = oIni.LoadData("Convergence", "Precision", 1)
            oNN.Validation = oIni.LoadData("Convergence", "Validation", False)
            oNN.ValidationSamples = oIni.LoadData("Convergence", "ValidationSamples", 10)
            oNN.Generalization = oIni.LoadData("Convergence", "Generalization", False)
            oNN.GeneralizationSamples = oIni.LoadData("Convergence", "GeneralizationSamples", 10)

            ' Training Settings
            oNN.TrainFor = oIni.LoadData("Settings", "TrainFor", CNeuralNetwork.enuTrainFor.enuBoth)
            oNN.BackTest = oIni.LoadData("TrainPeriod", "BackTest", True)
            oNN.BarsPriorTo = oIni.LoadData("TrainPeriod", "NumBars", 1000)
            oNN.LastDate = oIni.LoadData("TrainPeriod", "LastDate", Today)

            ' When Global is False, the symbol to display is read further down.
            oNN.Global = oIni.LoadData("Settings", "Global", True)

            ' Dynamic
            oNN.Dynamic = oIni.LoadData("Settings", "Dynamic", False)
            ' The step type is loaded even when Dynamic is off.
            oNN.DynamicStep = oIni.LoadData("Settings", "DynamicStep", CNeuralNetwork.enuDynamicStepType.enuDaily)

            ' Cluster
            oNN.Cluster = oIni.LoadData("Settings", "Cluster", False)
            oNN.NumIndividuals = oIni.LoadData("Settings", "NumIndividuals", 10)

            ' Preprocessing
            oNN.WarmUp = oIni.LoadData("Preprocessing", "WarmUp", 50)
            oNN.Discretize = oIni.LoadData("Preprocessing", "Discretize", False)
            oNN.NumBins = oIni.LoadData("Preprocessing", "NumBins", 10)
            oNN.DataMining = oIni.LoadData("Preprocessing", "DataMining", False)
            oNN.RescaleMethod = oIni.LoadData("Preprocessing", "RescaleMethod", CNeuralNetwork.enuRescaleMethod.enuLinear)
            oNN.SamplesOutOfRange = oIni.LoadData("Preprocessing", "RescalingRange", 10)

            ' Manual
            oNN.Manual = oIni.LoadData("Settings", "Manual", False)

            ' Each display selection is loaded only when its option is on; otherwise the field
            ' keeps whatever it held before.
            If Not oNN.Global Then msSelectedSymbol = oIni.LoadData("Settings", "ShowSymbol", "")
            If oNN.Dynamic Then mdSelectedDate = oIni.LoadData("Settings", "ShowDate", #1/1/1970#)
            If oNN.Cluster Then mnSelectedIndividual = oIni.LoadData("Settings", "ShowIndividual", 0)

            ' Always retrain
            mnIgnoreSamples = oIni.LoadData("Settings", "IgnoreNewSamples", 0)

            ' Retrain Reports
            mbLogScore = oIni.LoadData("Settings", "LogScore", False)

            ' Custom target
            msVBATargetLong = oIni.LoadData("Settings", "VBATargetLong", "")
            ' These keys were already read by ApplySettings, so this overwrites those values with
            ' whatever the INI holds now.
            msVBATargetshort = oIni.LoadData("Settings", "VBATargetShort", "")

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeErrorInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorInfo)
        End Try
    End Sub

#End Region

End Class
