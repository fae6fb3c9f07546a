' Trains, stores and queries an empirical price-range model that links discretized measurement
' values to how far later highs and lows moved from an anchor price. Training, driven by
' BuildScope, gathers per-symbol samples into a Data table in a Jet database. It then derives bin
' boundaries, saved as the Grid, and a lookup of per-bin coverage percentages keyed by the
' discretized measurements, saved as Lookup. Queries (Analyze, GetResults, GetResultsHistorical,
' AnalyzeHistorical) compute current measurement values and discretize them against a grid. They
' then either read the matching lookup entry or scan the Data table, and turn the target bins into
' prices or long/short vote signals. Most methods share mcolVariables, mnNumVariables, manBins,
' mafGrid, mnNumBoundaries and the lookup caches, so Initialize or InitializeIndicator must run
' first to load settings, measurements, grid and lookup. Tables and ini sections carry a "Name_"
' prefix when the scope belongs to a strategy database.
Option Strict Off
Option Explicit On


Imports ZenveLor
Imports VTDataStoreAPI110
Imports VTConsensusMatrixSolver110
Imports VTGeneticAlgorithmSolver110
Imports VTIndi110
Imports VTLanguage110
Imports VTNeuralNetworkSolver110
Imports VelnoMex
Imports VTVBA110

Partial Public Class CTradeScope

#Region "Class Declarations"

    Partial Public Structure TypeScopeLookup
        ''' <summary>
        ''' Semicolon-joined discretized values, one per measurement in mcolVariables order, for
        ''' example "1;2;0"; it is the same string used as the SortedList key, and the normalization
        ''' loop in CreateLookup writes entries back under it.
        ''' </summary>
        Dim sKey As String
        ''' <summary>
        ''' Per-measurement class: the raw 0/1/2 value for binary or trinary measurements, otherwise
        ''' the bin index from DiscretizeSample; SaveLookupToTable writes these as the Variable1..N
        ''' columns.
        ''' </summary>
        Dim anDiscreteData() As Integer
        ''' <summary>
        ''' One value per target bin (manBins(mnNumVariables) entries). CreateLookup first counts
        ''' how many samples' high-low range covered each bin and then rescales the counts to
        ''' percentages of nNumSamples; entries read by LoadLookup are already percentages.
        ''' </summary>
        Dim afProbability() As Single
        ''' <summary>
        ''' Number of Data rows that produced this key; it is the divisor in the percentage
        ''' conversion and the sample count reported with a result.
        ''' </summary>
        Dim nNumSamples As Integer
    End Structure

    ''' <summary>
    ''' Price that the target range is measured from. With enuPreviousClose, CalculateScope reads
    ''' the measurements from the daily record before the analyzed one; LoadINISettings forces
    ''' enuCurrentPrice for strategy scopes.
    ''' </summary>
    Enum enuScopeAnchor
        enuPreviousClose
        enuOpen
        enuCurrentPrice
    End Enum

#End Region

#Region "Variable Decalarations"

    ''' <summary>
    ''' Column prefix for the Data and Lookup measurement columns (Variable1..N), also appended to
    ''' msVBARootName to form msVBABaseName.
    ''' </summary>
    Private Const VARIABLE As String = "Variable"

    ''' <summary>
    ''' Base table names. A strategy scope prefixes them with its name and "_", for example
    ''' "Alpha_Data", because several scopes share one strategy database; a stand-alone scope uses
    ''' them bare in its own file.
    ''' </summary>
    Friend Const LOOKUP_TABLE As String = "Lookup"
    Friend Const DATA_TABLE As String = "Data"
    Friend Const GRID_TABLE As String = "Grid"
    Friend Const MEASUREMENTS_TABLE As String = "Measurements"
    Friend Const SYSTEMPARAMS_TABLE As String = "SystemParams"

    ''' <summary>
    ''' One-based Collection of modAIUtils.TypeInput. Its count becomes mnNumVariables, and its
    ''' order fixes which VariableN column and which grid row belong to each measurement.
    ''' </summary>
    Private mcolVariables As Collection
    Private msPath As String
    Private msName As String
    Private mdDateBuilt As Date
    Private msDescription As String
    Private mnOutlook As Integer
    Private mnAnchor As enuScopeAnchor
    Private mnPriceUnit As enuPriceUnit
    Private mnATRPeriod As Integer
    ''' <summary>
    ''' Binning settings for the target dimension only, which is the extra last slot of manBins and
    ''' the last row of the grid; each measurement's binning comes from its own
    ''' TypeInput.tBinSettings.
    ''' </summary>
    Private mtBinSettings As VelnoMex.modAITypes.TypeBinSettings

    ''' <summary>
    ''' Loaded from the ini "Enabled" key and persisted by the Enabled setter. CalculateScope
    ''' returns 0 when this is False and bCheckEnabled is set, and Initialize clears it when tables
    ''' exist but no global grid loads.
    ''' </summary>
    Private mbEnabled As Boolean

    ''' <summary>
    ''' Set through StopRun and polled after each symbol in BuildScope; a stopped run drops the
    ''' partly built tables.
    ''' </summary>
    Private mbStopRun As Boolean

    ''' <summary>
    ''' Measurement and parameter sheets loaded by LoadMeasurements and rebuilt by Save; mdsData
    ''' joins them on Number.
    ''' </summary>
    Private mdtMeasurements As DataTable
    Private mdtSystemParams As DataTable
    Private mdsData As DataSet
    ''' <summary>
    ''' Active boundaries: row k is measurement k (zero-based), row mnNumVariables is the target,
    ''' and column j is the upper edge of bin j. Width is mnNumBoundaries, so rows with fewer bins
    ''' leave trailing zeros.
    ''' </summary>
    Private mafGrid(,) As Single
    ''' <summary>
    ''' Bins per row with mnNumVariables + 1 entries; the last entry is the target bin count, which
    ''' sizes every probability array and the Probability columns.
    ''' </summary>
    Private manBins() As Integer

    ''' <summary>
    ''' Widest grid row: bins minus one for continuous rows, the full value count for binary or
    ''' trinary rows. It sets the Bound column count of the Grid table.
    ''' </summary>
    Private mnNumBoundaries As Integer
    Private mnNumVariables As Integer

    ''' <summary>
    ''' Periods passed to modAIUtils.UploadData. GetTimeframes rebuilds the list from goVote, and
    ''' AnalyzeHistorical replaces it with the caller's list, which then stays for later calls.
    ''' </summary>
    Private mcolTimeframes As SortedList

    Private mbStrategy As Boolean
    Private msStrategy As String

    Private msTemplate As String

    ''' <summary>
    ''' Global lookup from key string to TypeScopeLookup. LoadLookup fills it from the Lookup table,
    ''' and CreateLookup("") rebuilds it during training.
    ''' </summary>
    Private mcolGlobalLookup As SortedList

    ''' <summary>
    ''' Per-symbol lookups and grids that the historical paths of CalculateScope and
    ''' CalculateScopeHistorical compute lazily from the Data table and then reuse on later calls.
    ''' </summary>
    Private mcolSymbolLookup As Dictionary(Of String, SortedList)
    Private mcolSymbolGrid As Dictionary(Of String, Single(,))

    ''' <summary>
    ''' Script names derived from the scope (and strategy) name by ScriptNameFix in Initialize. They
    ''' are used when generating measurement scripts and uploading data, so they must be set before
    ''' Save or any analysis call.
    ''' </summary>
    Private msVBABaseName As String
    Private msVBARootName As String

#End Region

    ''' <summary>
    ''' The scope sName: a strategy's (bStrategy, its tables in the strategy database sPath) or a
    ''' stand-alone one (its own database in the program folder's TradeScope\).
    ''' </summary>
    Public Sub New(ByVal sName As String, ByVal sPath As String, ByVal bStrategy As Boolean)
        msName = sName
        mbStrategy = bStrategy
        ' A strategy scope keeps the strategy database path and takes the strategy name from that
        ' file name; a stand-alone scope ignores sPath and builds its own ".otd" path under the
        ' TradeScope directory.
        If bStrategy Then
            msPath = sPath
            msStrategy = System.IO.Path.GetFileNameWithoutExtension(sPath)
        Else
            msPath = AppPath & CTradeScopeManager.TSDIR & sName & ".otd"
        End If
        ' Collections start empty; measurements are filled later by InitInputs in Initialize or by
        ' the form values in Save.
        mcolVariables = New Collection
        mcolTimeframes = New SortedList
        mcolSymbolLookup = New Dictionary(Of String, SortedList)
        mcolSymbolGrid = New Dictionary(Of String, Single(,))
    End Sub

    Partial Public Structure TypeScopeLookup
        ''' <summary>An entry for the bins anDiscreteData with nTotalBins price bins (all 0).</summary>
        Public Sub New(ByVal anDiscreteData() As Integer, ByVal nTotalBins As Integer)
            ' The caller's array reference is kept, not copied, so the caller must pass a fresh
            ' array for each entry. sKey and nNumSamples are left at their defaults for the caller
            ' to set.
            Me.anDiscreteData = anDiscreteData
            ReDim afProbability(nTotalBins - 1)
        End Sub
    End Structure

#Region "Methods"

    ''' <summary>
    ''' Drops the trained tables (Data, Grid and Lookup) when they exist, leaving the measurement,
    ''' parameter and ini settings in place. BuildScope calls it first so that CreateDataTable's
    ''' CREATE TABLE starts on an empty database, and again when a run is stopped. Errors are logged
    ''' and not rethrown.
    ''' </summary>
    Public Sub DeleteData()
        Dim sSQL As String
        Dim oConn As VelnoMex.CADOConnection
        Dim sTable As String
        Dim sNativeInfo As String = String.Empty

        Try
            oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            ' IIf returns Object, and the concatenation turns it into the name: "Alpha_Data" for a
            ' strategy scope named Alpha, or plain "Data" for a stand-alone one.
            sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.DATA_TABLE
            If oConn.TableExists(sTable) Then
                sSQL = "DROP TABLE [" & sTable & "]"
                oConn.ExecuteNonQuery(sSQL)
            End If

            sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.GRID_TABLE
            If oConn.TableExists(sTable) Then
                sSQL = "DROP TABLE [" & sTable & "]"
                oConn.ExecuteNonQuery(sSQL)
            End If

            sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.LOOKUP_TABLE

            If oConn.TableExists(sTable) Then
                sSQL = "DROP TABLE [" & sTable & "]"
                oConn.ExecuteNonQuery(sSQL)
            End If

            ' Close and Dispose run only on success; after an exception the connection is left to
            ' the garbage collector.
            oConn.Close()
            oConn.Dispose()
            oConn = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Copies this scope's trained state into another database under the prefix sUniqueID. Settings
    ''' come from this object's current fields rather than from the source ini. Each source table
    ''' becomes sUniqueID_Measurements, _SystemParams, _Data, _Grid or _Lookup, and any existing
    ''' target is dropped first. The result follows the naming that a strategy scope named sUniqueID
    ''' uses in Trained, LoadGrid and LoadSettings.
    ''' </summary>
    Public Sub ImportTrainedScope(ByVal sFromPath As String, ByVal sToPath As String, ByVal sUniqueID As String)
        Dim oConnFrom As VelnoMex.CADOConnection
        Dim oConnTo As VelnoMex.CADOConnection
        Dim sKeyFrom As String
        Dim sKeyTo As String
        Dim oIni As VelnoMex.CIni
        Dim sNativeInfo As String = String.Empty

        Try
            oConnFrom = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sFromPath)
            oConnTo = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sToPath)

            oConnFrom.Open()
            oConnTo.Open()

            'General Settings
            sKeyFrom = "Ini"
            sKeyTo = sUniqueID

            ' The target's existing settings table named sUniqueID is dropped only when the source
            ' has an "Ini" table and the target already has one, so CIni then writes the settings
            ' into a fresh table.
            If oConnFrom.TableExists(sKeyFrom) AndAlso oConnTo.TableExists(sKeyTo) Then
                oConnTo.ExecuteNonQuery("DROP TABLE [" & sKeyTo & "]")
            End If
            ' CIni on table sUniqueID is the same section layout SaveINISettings writes for a
            ' strategy scope, so LoadINISettings can read it back under that name.
            oIni = New CIni(sToPath, sUniqueID)

            'Save settings
            oIni.SaveData("Settings", "Template", msTemplate)
            ' The key spelling "Oulook" matches SaveINISettings and LoadINISettings; changing it
            ' in one place alone would make stored outlooks fall back to the default of 5.
            oIni.SaveData("Settings", "Oulook", mnOutlook)
            oIni.SaveData("Settings", "Anchor", mnAnchor)
            oIni.SaveData("Settings", "PriceUnit", mnPriceUnit)
            oIni.SaveData("Settings", "ATRPeriod", mnATRPeriod)
            oIni.SaveData("Settings", "Description", msDescription)
            oIni.SaveData("Settings", "BinningMethod", mtBinSettings.nBinningMethod)
            oIni.SaveData("Settings", "NumBinsSamples", mtBinSettings.nNumBinsSamples)
            oIni.SaveData("Settings", "MinBin", mtBinSettings.fMinBin)
            oIni.SaveData("Settings", "MaxBin", mtBinSettings.fMaxBin)
            oIni.SaveData("Settings", "NumBinsSize", mtBinSettings.nNumBinsSize)
            oIni.SaveData("Settings", "CustomBoundaries", mtBinSettings.sCustomBoundaries)

            'Store Last Run Date in Training
            oIni.SaveData("Results", "Last Run", mdDateBuilt)
            oIni.Dispose()

            'Measurements Table
            sKeyFrom = CTradeScope.MEASUREMENTS_TABLE
            ' Each table copy follows the same pattern: copy only when the source table exists,
            ' and drop any target table of that name first so CopyTable does not collide.
            sKeyTo = sUniqueID & "_Measurements"

            If oConnFrom.TableExists(sKeyFrom) Then
                If oConnTo.TableExists(sKeyTo) Then
                    oConnTo.ExecuteNonQuery("DROP TABLE [" & sKeyTo & "]")
                End If
                oConnTo.CopyTable(sFromPath, sKeyFrom, sKeyTo)
            End If

            'SystemParams Table
            sKeyFrom = CTradeScope.SYSTEMPARAMS_TABLE
            sKeyTo = sUniqueID & "_SystemParams"

            If oConnFrom.TableExists(sKeyFrom) Then
                If oConnTo.TableExists(sKeyTo) Then
                    oConnTo.ExecuteNonQuery("DROP TABLE [" & sKeyTo & "]")
                End If
                oConnTo.CopyTable(sFromPath, sKeyFrom, sKeyTo)
            End If

            'Data Table
            sKeyFrom = CTradeScope.DATA_TABLE
            sKeyTo = sUniqueID & "_Data"

            If oConnFrom.TableExists(sKeyFrom) Then
                If oConnTo.TableExists(sKeyTo) Then
                    oConnTo.ExecuteNonQuery("DROP TABLE [" & sKeyTo & "]")
                End If
                oConnTo.CopyTable(sFromPath, sKeyFrom, sKeyTo)
            End If

            'Grid Table
            sKeyFrom = CTradeScope.GRID_TABLE
            sKeyTo = sUniqueID & "_Grid"

            If oConnFrom.TableExists(sKeyFrom) Then
                If oConnTo.TableExists(sKeyTo) Then
                    oConnTo.ExecuteNonQuery("DROP TABLE [" & sKeyTo & "]")
                End If
                oConnTo.CopyTable(sFromPath, sKeyFrom, sKeyTo)
            End If

            'Lookup Table
            sKeyFrom = CTradeScope.LOOKUP_TABLE
            sKeyTo = sUniqueID & "_Lookup"

            If oConnFrom.TableExists(sKeyFrom) Then
                If oConnTo.TableExists(sKeyTo) Then
                    oConnTo.ExecuteNonQuery("DROP TABLE [" & sKeyTo & "]")
                End If
                oConnTo.CopyTable(sFromPath, sKeyFrom, sKeyTo)
            End If

            'Old Table Name
            sKeyFrom = sUniqueID
            sKeyTo = sUniqueID & "_Lookup"

            ' A source table named sUniqueID is also copied into sUniqueID_Lookup. Because this
            ' runs after the Lookup copy, when both source tables exist this copy replaces the one
            ' just made.
            If oConnFrom.TableExists(sKeyFrom) Then
                If oConnTo.TableExists(sKeyTo) Then
                    oConnTo.ExecuteNonQuery("DROP TABLE [" & sKeyTo & "]")
                End If
                oConnTo.CopyTable(sFromPath, sKeyFrom, sKeyTo)
            End If

            oConnFrom.Close()
            oConnFrom.Dispose()
            oConnFrom = Nothing

            oConnTo.Close()
            oConnTo.Dispose()
            oConnTo = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        Finally
            ' Disposes whichever connections were created, which covers an exception raised before
            ' the Close/Dispose calls inside the Try.
            If oConnFrom IsNot Nothing Then oConnFrom.Dispose()
            If oConnTo IsNot Nothing Then oConnTo.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Runs the whole training pass over every symbol in goWorld, updating the form's status bar as
    ''' it goes. It returns False only when the database file is missing; a stopped or failed run
    ''' still returns True and reports its outcome only through the status text. The required order
    ''' is: drop old tables, create Data, collect samples and per-symbol grids, create the Lookup
    ''' table, build and save the global grid, build and save the global lookup, and finally stamp
    ''' the build date.
    ''' </summary>
    Friend Function BuildScope(ByVal oFrmTradeScope As frmTradeScope) As Boolean
        Dim colSymbols() As ZenveLor.tSymbol
        Dim nNumSymbols As Integer
        Dim nNumRec As Integer
        Dim nStartRec As Integer
        Dim oConn As VelnoMex.CADOConnection
        Dim i As Integer
        Dim oDP As ZenveLor.COTDPBase
        Dim sStatus As String

        goMouse.Busy()

        ' GetAllSymbols fills colSymbols and returns its count, which bounds the collection loop.
        nNumSymbols = goWorld.GetAllSymbols(colSymbols)

        ' Training writes into an existing database file only and never creates it here.
        If Not IO.File.Exists(msPath) Then
            goMouse.Done()
            Return False
        End If

        ' DeleteData must come before CreateDataTable, otherwise CREATE TABLE would hit the
        ' previous run's Data table.
        DeleteData()

        CreateDataTable()
        ' Refreshes mcolTimeframes from goVote so that CollectData uploads measurements with the
        ' current periods.
        GetTimeframes()
        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()

        For i = 0 To nNumSymbols - 1
            'Let's give some user feedback during the training process, since this model is typically trained over the entire vendor database.
            sStatus = modLocalize.TL("Collecting Samples (%1 of %2): %3.", i + 1, nNumSymbols, colSymbols(i).sSymbol)
            oFrmTradeScope.sbMainStatus.Panels(0).Text = sStatus

            oDP = goTradeScopeMgr.moDPMgr.GetDPEx(colSymbols(i).sSymbol, colSymbols(i).sCountry, colSymbols(i).sExchange, colSymbols(i).nSymbolType, colSymbols(i), ZenveLor.enuPeriodicity.enuPeriodDaily, 1, True)

            goProcess.ProcessMajor = sStatus
            ' Picks the back-test window for this symbol; CollectData receives it as a start
            ' record and an exclusive end record.
            GetDataCollectionRecords(oDP, nStartRec, nNumRec)
            CollectData(oDP, nStartRec, (nStartRec + nNumRec), mcolTimeframes, oConn)

            ' Builds this symbol's grid from its own Data rows. Because the symbol is non-empty,
            ' the grid is only cached in mcolSymbolGrid and not written to the Grid table, but
            ' manBins and mnNumBoundaries are overwritten.
            CreateGrid(GetSymbol(oDP), oConn)

            ' DoEvents lets the form handle a stop request, which sets StopRun before the flag is
            ' checked.
            goProcess.DoEvents(False)
            If mbStopRun Then
                Exit For
            End If
        Next

        If mbStopRun = False Then

            sStatus = modLocalize.TL("Creating lookup tables for TradeScope.")
            oFrmTradeScope.sbMainStatus.Panels(0).Text = sStatus

            goProcess.ProcessMajor = sStatus
            ' The Lookup table's Probability column count is read from manBins(mnNumVariables), as
            ' left by the last CreateGrid call. The target bin count depends only on
            ' mtBinSettings, so it is the same for every symbol.
            CreateLookupTable()
            ' The global grid (empty symbol) replaces mafGrid and is saved to the Grid table,
            ' deleting any earlier rows for the empty symbol.
            CreateGrid("", oConn)
            ' Builds mcolGlobalLookup from all Data rows against the global grid and inserts it
            ' into the Lookup table created just above.
            CreateLookup(oConn, "", mafGrid, mcolGlobalLookup)
        End If

        goProcess.ProcessMajor = ""

        If mbStopRun Then
            oFrmTradeScope.sbMainStatus.Panels(0).Text = modLocalize.TL("TradeScope Analysis stopped.")
            ' A stopped run drops the partial Data, Grid and Lookup tables so that Trained reports
            ' False afterwards.
            DeleteData()

        Else
            oFrmTradeScope.sbMainStatus.Panels(0).Text = modLocalize.TL("Performing TradeScope Analysis...")

            ' Checks only that the Data and Grid tables exist; Lookup is not required for success.
            If Trained(False) Then
                mdDateBuilt = Date.Now

                SaveResults()

                oFrmTradeScope.sbMainStatus.Panels(0).Text = modLocalize.TL("Last Run on: " & CStr(mdDateBuilt))

            Else

                oFrmTradeScope.sbMainStatus.Panels(0).Text = modLocalize.TL("TradeScope run failed.")

            End If

        End If

        oConn.Close()
        oConn.Dispose()

        goMouse.Done()

        ' True means only that the database file existed; the status text carries the actual
        ' outcome.
        Return True

    End Function

    ''' <summary>
    ''' Pulls all settings and measurement definitions from the form into the fields through ByRef
    ''' arguments. A non-empty sTemplate then overrides the template name. The method rebuilds the
    ''' measurement and parameter tables from mcolVariables, persists tables and ini, and finally
    ''' regenerates the measurement scripts. It relies on msVBARootName and msVBABaseName from an
    ''' earlier Initialize call.
    ''' </summary>
    Friend Sub Save(ByVal oFrmTradeScope As frmTradeScope, ByVal sTemplate As String)

        ' GetValues writes straight into the private fields, including mcolVariables, so the steps
        ' below work on the form's current definitions.
        oFrmTradeScope.GetValues(msTemplate, mcolVariables, mnOutlook, mnAnchor, mnPriceUnit, mnATRPeriod, msDescription, mtBinSettings)

        If sTemplate.Length > 0 Then
            msTemplate = sTemplate
        End If

        ' Regenerates mdtMeasurements and mdtSystemParams from mcolVariables; SaveSettings writes
        ' these rebuilt tables.
        modAIUtils.UpdateAIDataTables(mcolVariables, VelnoMex.modAITypes.enuAIType.enuTradeScope, False, mdtMeasurements, mdtSystemParams)

        ' Drops and recreates the Measurements and SystemParams tables before writing, so rows for
        ' removed measurements do not survive, and then writes the ini settings.
        SaveSettings()

        'Save the measurement scripts
        DeleteScripts()

        'save measurements to scripts
        modAIUtils.SaveInputScripts(mdtMeasurements, Nothing, Nothing, msVBARootName, msVBABaseName, IIf(mbStrategy, msStrategy, msName), VelnoMex.modAITypes.enuAIType.enuTradeScope, mbStrategy, True)

    End Sub

    ''' <summary>
    ''' Reports whether a usable trained model is on disk: the Data and Grid tables must exist, and
    ''' with bHistorical the Lookup table too. A missing database file gives False, and an exception
    ''' is logged and yields the default False.
    ''' </summary>
    Public Function Trained(ByVal bHistorical As Boolean) As Boolean
        Dim oConn As VelnoMex.CADOConnection
        Dim bTrained As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            If IO.File.Exists(msPath) = False Then Return False
            oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            ' IIf returns Object and is implicitly converted to the table name string, which
            ' Option Strict Off permits.
            bTrained = oConn.TableExists(IIf(mbStrategy, msName & "_", "") & CTradeScope.DATA_TABLE)
            bTrained = bTrained AndAlso oConn.TableExists(IIf(mbStrategy, msName & "_", "") & CTradeScope.GRID_TABLE)

            If bHistorical Then
                bTrained = bTrained AndAlso oConn.TableExists(IIf(mbStrategy, msName & "_", "") & CTradeScope.LOOKUP_TABLE)
            End If

            oConn.Close()
            oConn.Dispose()
            oConn = Nothing

            Return bTrained

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function

    ''' <summary>
    ''' Prepares the scope for use as an indicator. It builds the script names, loads measurements
    ''' and ini settings, and fills mcolVariables. It then compiles the TradeScopes script project
    ''' for this scope instead of regenerating scripts, and finally loads the global grid and
    ''' lookup. LoadLookup must follow LoadGrid, because LoadGrid sets manBins and mnNumVariables,
    ''' which size every lookup entry.
    ''' </summary>
    Public Sub InitializeIndicator()
        Dim sNativeInfo As String = String.Empty
        Dim sSource As String

        Try
            ' A strategy scope's scripts are named after both the strategy and the scope, so two
            ' strategies can hold scopes with the same name.
            If mbStrategy Then
                msVBARootName = VTVBA110.CIDE.ScriptNameFix(msStrategy & "_" & msName & "_")
            Else
                msVBARootName = VTVBA110.CIDE.ScriptNameFix(msName & "_")
            End If

            msVBABaseName = msVBARootName & VARIABLE

            ' Measurements must be loaded before InitInputs, which builds mcolVariables from
            ' mdtMeasurements and mdtSystemParams.
            LoadMeasurements()
            LoadSettings()

            modAIUtils.InitInputs(mdtMeasurements, mdtSystemParams, VelnoMex.modAITypes.enuAIType.enuTradeScope, False, mcolVariables)

            ' sSource is passed as an output argument and not used afterwards.
            VTVBA110.CIDE.GetInstance().Compile(ZenveLor.enuVBACompileProject.enuCompileTradeScopes, msName, False, False, False, False, Date.MinValue, sSource)

            ' Trained tables combined with a missing grid for the empty symbol (for example a Grid
            ' table without global rows) disable the scope; an untrained scope keeps the Enabled
            ' value read from the ini.
            If Not LoadGrid("") Then

                'Only disable if we have proper data

                If Trained(False) Then

                    mbEnabled = False

                End If

            End If

            LoadLookup()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same preparation as InitializeIndicator, but instead of compiling, bCompile regenerates the
    ''' measurement scripts from the loaded tables. Call it before Save, analysis or training, since
    ''' all of them depend on the script names and on mcolVariables set here.
    ''' </summary>
    Public Sub Initialize(ByVal bCompile As Boolean)
        Dim sNativeInfo As String = String.Empty

        Try

            If mbStrategy Then
                msVBARootName = VTVBA110.CIDE.ScriptNameFix(msStrategy & "_" & msName & "_")
            Else
                msVBARootName = VTVBA110.CIDE.ScriptNameFix(msName & "_")
            End If

            msVBABaseName = msVBARootName & VARIABLE

            LoadMeasurements()
            LoadSettings()

            modAIUtils.InitInputs(mdtMeasurements, mdtSystemParams, VelnoMex.modAITypes.enuAIType.enuTradeScope, False, mcolVariables)

            ' Deleting first keeps the script set equal to the current measurements before
            ' SaveInputScripts writes one script per measurement.
            If bCompile Then

                'Save the measurement scripts
                DeleteScripts()
                modAIUtils.SaveInputScripts(mdtMeasurements, Nothing, Nothing, msVBARootName, msVBABaseName, IIf(mbStrategy, msStrategy, msName), VelnoMex.modAITypes.enuAIType.enuTradeScope, mbStrategy, True)

            End If

            If Not LoadGrid("") Then

                'Only disable if we have proper data

                If Trained(False) Then

                    mbEnabled = False

                End If

            End If

            LoadLookup()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when Analyze produced a result with at least one sample. oResult is
    ''' cleared first so a caller never sees an object left over from an earlier call, and an
    ''' exception is logged and returns False.
    ''' </summary>
    Public Function GetResults(ByVal oDP As ZenveLor.COTDPBase, ByVal bSymbol As Boolean, ByVal nRec As Integer, ByRef oResult As CTradeScopeResult) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            oResult = Nothing

            Analyze(oDP, bSymbol, nRec, oResult)

            ' Assigning the function name sets the return value without leaving the Try, so a
            ' later exception would still be caught.
            GetResults = oResult IsNot Nothing AndAlso oResult.NumSamples > 0

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try


    End Function

    ''' <summary>
    ''' Computes one CTradeScopeResult per record of oDP, skipping the enabled check, so it runs
    ''' even when the scope is disabled. Non-time-based bars, fewer than two daily records or a
    ''' failed upload return False with aoResult untouched. Unlike Analyze, it uses mcolTimeframes
    ''' as already set rather than refreshing it from goVote.
    ''' </summary>
    Public Function GetResultsHistorical(ByVal oDP As ZenveLor.COTDPBase, ByVal bSymbol As Boolean, ByRef aoResult() As CTradeScopeResult) As Boolean
        Dim oDailyDP As ZenveLor.CNSDPBase
        Dim nRec As Integer
        Dim afData(,) As Single
        Dim abMissing(,) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            If oDP.Period.TimeBased = False Then
                Exit Function
            End If


            ' Measurements and targets are daily, so any other periodicity or compression is
            ' mapped to a daily data provider confirmed by time frame.
            If oDP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily AndAlso oDP.Compression = 1 Then
                oDailyDP = oDP
            Else
                oDailyDP = oDP.GetDP(ZenveLor.enuDPConfirmation.enuDPConfirmationTimeFrame, ZenveLor.enuPeriodicity.enuPeriodDaily, 1)
            End If

            If oDailyDP.NumRec < 2 Then
                Exit Function
            End If

            ' Measurement values are computed once for the entire daily history; CalculateScope
            ' then indexes afData by daily record.
            If modAIUtils.UploadData(mcolVariables, oDailyDP, 0, oDailyDP.NumRec, msVBABaseName, afData, abMissing, VelnoMex.modAITypes.enuAIType.enuTradeScope, False, mcolTimeframes, Nothing, Nothing) = False Then
                Exit Function
            End If

            ' Sized to oDP's record count; entries whose CalculateScope found no samples stay
            ' Nothing.
            ReDim aoResult(oDP.NumRec - 1)

            ' Record 0 is skipped and left Nothing, because CalculateScope handles nHistRec = 0
            ' on the same path as a current-bar request.
            For nRec = 1 To oDP.NumRec - 1
                CalculateScope(oDP, oDailyDP, bSymbol, afData, nRec, False, aoResult(nRec))
            Next

            Return True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try


    End Function

    ''' <summary>
    ''' Computes the scope for one record (nRec of 0 or less means the current bar) and returns the
    ''' sample count, where 0 means no result. Goes through the enabled and trained checks in
    ''' CalculateScope.
    ''' </summary>
    Public Function Analyze(ByVal oDP As ZenveLor.COTDPBase, ByVal bSymbol As Boolean, ByVal nRec As Integer, ByRef oResult As CTradeScopeResult) As Integer
        Dim oDailyDP As ZenveLor.CNSDPBase
        Dim afData(,) As Single
        Dim abMissing(,) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            If oDP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily AndAlso oDP.Compression = 1 Then
                oDailyDP = oDP
            Else
                oDailyDP = oDP.GetDP(ZenveLor.enuDPConfirmation.enuDPConfirmationTimeFrame, ZenveLor.enuPeriodicity.enuPeriodDaily, 1)
            End If

            If oDailyDP.NumRec < 2 Then
                Return 0
            End If

            ' Refreshes timeframes from goVote before uploading, so current-bar analysis follows
            ' the active vote periods.
            GetTimeframes()

            If modAIUtils.UploadData(mcolVariables, oDailyDP, 0, oDailyDP.NumRec, msVBABaseName, afData, abMissing, VelnoMex.modAITypes.enuAIType.enuTradeScope, False, mcolTimeframes, Nothing, Nothing) = False Then
                Return 0
            End If

            ' bCheckEnabled True makes a disabled or untrained scope return 0 before any database
            ' work.
            Return CalculateScope(oDP, oDailyDP, bSymbol, afData, nRec, True, oResult)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try


    End Function

    ''' <summary>
    ''' Produces long/short vote signals over lStartRec..lEndRec, using the caller's cutoffs and the
    ''' records already voted in oSignals. It returns False when bars are not time-based, fewer than
    ''' two daily records exist or the upload fails, and otherwise returns what
    ''' CalculateScopeHistorical reports.
    ''' </summary>
    Public Function AnalyzeHistorical(ByVal oDP As ZenveLor.COTDPBase, ByVal bSymbol As Boolean, ByVal nLongSegmentTop As Integer, ByVal fLongCutoffTop As Single, ByVal nLongSegmentBottom As Integer, ByVal fLongCutoffBottom As Single, ByVal nLongMinSamples As Integer, ByVal nShortSegmentBottom As Integer, ByVal fShortCutoffBottom As Single, ByVal nShortSegmentTop As Integer, ByVal fShortCutoffTop As Single, ByVal nShortMinSamples As Integer, ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal colTimeframes As System.Collections.SortedList, ByRef oSignals As ZenveLor.CVotingSignalsBase) As Boolean
        Dim oDailyDP As ZenveLor.CNSDPBase
        Dim afData(,) As Single
        Dim abMissing(,) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            If oDP.Period.TimeBased = False Then Exit Function


            If oDP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily AndAlso oDP.Compression = 1 Then
                oDailyDP = oDP
            Else
                oDailyDP = oDP.GetDP(ZenveLor.enuDPConfirmation.enuDPConfirmationTimeFrame, ZenveLor.enuPeriodicity.enuPeriodDaily, 1)
            End If

            If oDailyDP.NumRec < 2 Then
                Exit Function
            End If

            'Force input values
            mcolTimeframes = colTimeframes

            ' Uses the caller's colTimeframes, just stored in mcolTimeframes, which later calls to
            ' this object also inherit.
            If modAIUtils.UploadData(mcolVariables, oDailyDP, 0, oDailyDP.NumRec, msVBABaseName, afData, abMissing, VelnoMex.modAITypes.enuAIType.enuTradeScope, False, mcolTimeframes, Nothing, Nothing) = False Then
                Exit Function
            End If

            Return CalculateScopeHistorical(oDP, oDailyDP, bSymbol, nLongSegmentTop, fLongCutoffTop, nLongSegmentBottom, fLongCutoffBottom, nLongMinSamples, nShortSegmentBottom, fShortCutoffBottom, nShortSegmentTop, fShortCutoffTop, nShortMinSamples, afData, lStartRec, lEndRec, oSignals)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try


    End Function

    ''' <summary>
    ''' Builds one price-range result for daily record nDDRec. There are three sources. The cached
    ''' or newly built per-symbol lookup is used for historical symbol requests. The global lookup
    ''' is used when it has entries. Otherwise an SQL scan of the Data table selects rows whose
    ''' measurements fall in the same bins. Bin percentages are then turned into price levels around
    ''' the anchor price. The return value is the number of samples, and 0 leaves oResult unchanged.
    ''' </summary>
    Private Function CalculateScope(ByVal oDP As ZenveLor.CNSDPBase, ByVal oDailyDP As ZenveLor.CNSDPBase, ByVal bSymbol As Boolean, ByVal afData(,) As Single, ByVal nHistRec As Integer, ByVal bCheckEnabled As Boolean, ByRef oResult As CTradeScopeResult) As Integer
        Dim i As Integer
        Dim afGrid(,) As Single
        Dim afBinPrices() As Single
        Dim aSamples() As Single
        Dim bDaily As Boolean
        Dim bUseLookup As Boolean
        Dim bEmpiricalAnalysis As Boolean
        Dim colLookup As SortedList
        Dim oData As System.Data.DataTable
        Dim v0 As Single, v1 As Single
        Dim nDDRec As Integer
        Dim nDataRec As Integer
        Dim nRec As Integer
        Dim lLow As Integer
        Dim lHigh As Integer
        Dim lBin As Integer
        Dim nBin As Integer
        Dim oConn As VelnoMex.CADOConnection
        Dim sCriteria As String
        Dim oVar As modAIUtils.TypeInput
        Dim onVarType As VelnoMex.modAITypes.enuAIMeasurementType
        Dim oLookup As TypeScopeLookup
        Dim f4 As Single
        Dim l As Integer
        Dim fBuiltPrice As Single
        Dim nSample As Integer
        Dim sSymbol As String

        ' Only current-bar calls from Analyze check Enabled and Trained; GetResultsHistorical
        ' passes False and skips both.
        If bCheckEnabled Then
            'Are we enabled?
            If mbEnabled = False Then Return 0
            If Trained(False) = False Then Return 0
        End If

        ' bUseLookup means "restrict to this symbol"; it turns False below when the symbol has no
        ' stored grid and the global grid is used instead.
        bUseLookup = bSymbol

        If bSymbol Then

            sSymbol = GetSymbol(oDP)

            ' LoadGrid rebuilds mafGrid whenever the Grid table returns a row set, even an empty
            ' one. A failed symbol load therefore leaves an empty grid, and LoadGrid("") is needed
            ' to restore the global one. When the symbol grid does load, mafGrid holds it for the
            ' rest of this call.
            If nHistRec <= 0 AndAlso LoadGrid(sSymbol) = False Then
                'If not trained, then fallback to the global lookup table
                If LoadGrid("") Then
                    bUseLookup = False
                Else
                    Return 0
                End If
            End If

        End If

        ' In simulation and lab modes the analysis date comes from the program clock OT_Now, not
        ' the last loaded record.
        bDaily = (VelnoMex.modUtilityMain.goGlobals.Mode = ZenveLor.enuMode.SIMULATION_MODE OrElse VelnoMex.modUtilityMain.goGlobals.Mode = ZenveLor.enuMode.LAB_MODE)

        ' For historical requests a non-daily oDP record is mapped to its daily record by date; a
        ' date with no daily record returns 0.
        If nHistRec > 0 Then
            If oDP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily AndAlso oDP.Compression = 1 Then
                nDDRec = nHistRec
            Else
                nDDRec = oDailyDP.FindRecordByDate(oDP.Date(nHistRec))
            End If
            If nDDRec < 0 Then
                Return 0
            End If
        Else
            If bDaily Then
                ' update, so do as of now
                nDDRec = oDailyDP.FindRecordByDate(VelnoMex.modUtilityMain.goGlobals.OT_Now)
                If nDDRec < 0 Then
                    Return 0
                End If
            Else
                ' manual run, do as of last record
                nDDRec = oDailyDP.NumRec - 1
            End If
        End If

        ' Defaults to the loaded grid (global, or the symbol's after a successful LoadGrid); the
        ' per-symbol cache below can replace it.
        afGrid = mafGrid

        If bUseLookup Then

            ' Only historical symbol requests use or build the per-symbol lookup cache; a
            ' current-bar symbol request falls through to the filtered SQL scan.
            If nHistRec > 0 Then

                If mcolSymbolLookup.ContainsKey(sSymbol) Then
                    colLookup = mcolSymbolLookup.Item(sSymbol)
                    afGrid = mcolSymbolGrid.Item(sSymbol)
                    bEmpiricalAnalysis = True
                Else

                    ' First historical use of a symbol builds its grid from its own Data rows and
                    ' then its lookup; only a successful lookup is cached, so a failure is retried
                    ' on the next call.
                    oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
                    oConn.Open()

                    CreateGrid(sSymbol, oConn)
                    afGrid = mcolSymbolGrid.Item(sSymbol)

                    bEmpiricalAnalysis = CreateLookup(oConn, sSymbol, afGrid, colLookup)

                    oConn.Close()
                    oConn.Dispose()

                    If bEmpiricalAnalysis Then
                        mcolSymbolLookup.Add(sSymbol, colLookup)
                    End If

                End If
            Else
                bEmpiricalAnalysis = False
            End If

        Else

            ' Global requests use the lookup only when it holds entries; an empty or missing
            ' lookup falls back to the SQL scan over all symbols.
            If mcolGlobalLookup IsNot Nothing AndAlso mcolGlobalLookup.Values.Count > 0 Then
                bEmpiricalAnalysis = True
            Else
                bEmpiricalAnalysis = False
            End If

            colLookup = mcolGlobalLookup

        End If

        ' Number of target bins; the sample array has one slot per bin and the price array one per
        ' boundary (bins minus one).
        nSample = manBins(mnNumVariables)

        Dim sTable As String = IIf(mbStrategy, msName & "_", "") & CTradeScope.DATA_TABLE
        sCriteria = "SELECT High, Low FROM [" & sTable & "] WHERE "

        ' SQLFixup is applied before the symbol is embedded in the quoted SQL literal.
        If bUseLookup Then
            sCriteria &= " Symbol = '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "' AND "
        End If

        ' Builds one clause per measurement that selects Data rows in the same bin as today's
        ' value. With boundaries 0.5, 1.0 and 1.5 (4 bins), a value of 1.2 falls in bin 2 and
        ' gives "Variable1 > 1.0 AND Variable1 <= 1.5". A value of 0.1 gives "<= 0.5", and 2.0
        ' (bin 3) gives ">= 1.5".
        If bEmpiricalAnalysis = False Then

            For i = 0 To mnNumVariables - 1

                'Is this variable part of the TradeScope model?
                oVar = CType(mcolVariables.Item(i + 1), modAIUtils.TypeInput)
                onVarType = oVar.nType

                ' With the previous-close anchor, measurements come from the record before nDDRec,
                ' matching the record the anchor price is taken from.
                nDataRec = IIf(mnAnchor = enuScopeAnchor.enuPreviousClose, nDDRec - 1, nDDRec)
                v1 = afData(i + 1, nDataRec)

                ' Binary and trinary measurements match on exact value, with the Single.MinValue
                ' missing marker read as 0, the same way CreateLookup and GetScopeLookup classify
                ' them.
                If onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary OrElse onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then

                    If v1 = Single.MinValue Then
                        v1 = 0
                    End If

                    sCriteria &= VARIABLE & (i + 1).ToString & " = " & VelnoMex.modDBUtils.NumericToUS(CInt(v1))

                Else

                    nBin = DiscretizeSample(v1, i, afGrid)

                    If nBin = 0 Then

                        sCriteria &= VARIABLE & (i + 1).ToString & " <= " & VelnoMex.modDBUtils.NumericToUS(afGrid(i, nBin))

                    ElseIf nBin < manBins(i) - 1 Then

                        sCriteria &= VARIABLE & (i + 1).ToString & " > " & VelnoMex.modDBUtils.NumericToUS(afGrid(i, nBin - 1)) & " AND Variable" & (i + 1).ToString & " <= " & VelnoMex.modDBUtils.NumericToUS(afGrid(i, nBin))

                    Else

                        sCriteria &= VARIABLE & (i + 1).ToString & " >= " & VelnoMex.modDBUtils.NumericToUS(afGrid(i, nBin - 1))

                    End If

                End If

                If i < mnNumVariables - 1 Then sCriteria &= " AND "

            Next

            oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            ' With no Data table, l stays 0 and the function returns 0 without building a result.
            If oConn.TableExists(sTable) Then
                oData = oConn.GetDataTable(sCriteria, sTable)

                If Not oData Is Nothing Then

                    ' nSample slots, one per target bin, each counting rows whose high-low range
                    ' covered that bin.
                    ReDim aSamples(nSample - 1)

                    l = oData.Rows.Count

                    ' get the bin #'s for the high and low and fill in the sample bins

                    For i = 0 To l - 1

                        v0 = CSng(oData.Rows(i).Item("High"))
                        v1 = CSng(oData.Rows(i).Item("Low"))

                        lHigh = DiscretizeSample(v0, mnNumVariables, afGrid)
                        lLow = DiscretizeSample(v1, mnNumVariables, afGrid)

                        ' Every bin between the low's bin and the high's bin is counted, since the
                        ' price range spanned all of them.
                        For lBin = lLow To lHigh
                            aSamples(lBin) += 1
                        Next lBin

                    Next

                    oData.Dispose()
                    oData = Nothing

                    ' Converts counts to percentages of matching rows: with 4 rows, a bin covered
                    ' by 3 of them becomes 75.
                    If l > 0 Then

                        For lBin = 0 To nSample - 1

                            aSamples(lBin) = aSamples(lBin) / l * 100

                        Next


                    End If

                End If

            End If

            oConn.Close()
            oConn.Dispose()
            oConn = Nothing

        Else

            ' The lookup entry's probabilities are already percentages, so no rescaling follows.
            If Not colLookup Is Nothing AndAlso colLookup.Values.Count > 0 Then

                nDataRec = IIf(mnAnchor = enuScopeAnchor.enuPreviousClose, nDDRec - 1, nDDRec)
                ReDim aSamples(nSample - 1)

                ' The daily provider is passed for both arguments, so GetScopeLookup uses nDataRec
                ' directly as a daily index. aSamples then shares the cached entry's array, which
                ' must not be modified.
                If GetScopeLookup(oDailyDP, oDailyDP, afData, nDataRec, colLookup, afGrid, oLookup) Then

                    aSamples = oLookup.afProbability
                    l = oLookup.nNumSamples

                End If

            End If
        End If

        ' l is 0 when no rows or no lookup entry matched, and then oResult is left unchanged.
        If l > 0 Then

            ReDim afBinPrices(nSample - 2)

            ' Maps the daily record back to oDP's own bars; record 0 or a missing date returns 0,
            ' because the previous-close anchor needs the record before.
            nRec = oDP.FindRecordByDate(oDailyDP.Date(nDDRec))

            If nRec < 1 Then Return 0


            ' The anchor price is the reference that the target boundaries, stored as offsets from
            ' the anchor during training, are added to.
            Select Case mnAnchor

                Case enuScopeAnchor.enuPreviousClose
                    fBuiltPrice = oDP.Close(nRec - 1)

                Case enuScopeAnchor.enuOpen
                    fBuiltPrice = oDP.Open(nRec)

                Case enuScopeAnchor.enuCurrentPrice

                    'In daily mode, we want to build from the current close
                    If bDaily Then
                        fBuiltPrice = oDP.Close(nRec)

                    ElseIf nDataRec > 0 Then

                        fBuiltPrice = oDP.Close(nRec)

                    Else

                        ' With the current-price anchor outside daily mode and nDataRec at 0, the
                        ' last bar of oDP is used as the current price.
                        fBuiltPrice = oDP.Close(oDP.NumRec - 1)

                    End If

            End Select

            ' Converts each target boundary into a price in the unit used when the Data rows were
            ' written. In ATR units with anchor 100, ATR 2 and boundary -1.5, the price is 97. In
            ' percent with boundary 2, it is 100 × 1.02 = 102. In points with boundary 2, it is
            ' 102.
            Select Case mnPriceUnit

                Case enuPriceUnit.enuPriceUnitNone

                    ' The ATR is taken on the previous daily record. At nDDRec 0 it stays 0, so
                    ' every boundary price equals the anchor.
                    If nDDRec > 0 Then
                        f4 = oDailyDP.ATREx(nDDRec - 1, mnATRPeriod)
                    End If

                    For i = 0 To nSample - 2
                        afBinPrices(i) = fBuiltPrice + afGrid(mnNumVariables, i) * f4
                    Next

                Case enuPriceUnit.enuPriceUnitPercent

                    For i = 0 To nSample - 2
                        afBinPrices(i) = fBuiltPrice * (1 + afGrid(mnNumVariables, i) / 100)
                    Next

                Case enuPriceUnit.enuPriceUnitPoints

                    For i = 0 To nSample - 2
                        afBinPrices(i) = fBuiltPrice + afGrid(mnNumVariables, i)
                    Next

            End Select

            ' The result carries both the bin prices and the bin percentages, plus the analysis
            ' date and mdDateBuilt for display.
            oResult = New CTradeScopeResult(afBinPrices, aSamples, mnOutlook, l, msName, bSymbol, bUseLookup, fBuiltPrice, oDailyDP.Date(nDDRec), mdDateBuilt)

        End If


        Return l

    End Function

    ''' <summary>
    ''' Scans records lStartRec..lEndRec that already carry a long or short vote in oSignals. For
    ''' each, it builds the target-bin coverage percentages from the lookup or from a full
    ''' Data-table match, then adds a signal of that direction when the outer-bin percentages pass
    ''' the cutoffs. The signal vote line is written back only when at least one signal was added.
    ''' </summary>
    Private Function CalculateScopeHistorical(ByVal oDP As ZenveLor.CNSDPBase, ByVal oDailyDP As ZenveLor.CNSDPBase, ByVal bSymbol As Boolean, ByVal nLongSegmentTop As Integer, ByVal fLongCutoffTop As Single, ByVal nLongSegmentBottom As Integer, ByVal fLongCutoffBottom As Single, ByVal nLongMinSamples As Integer, ByVal nShortSegmentBottom As Integer, ByVal fShortCutoffBottom As Single, ByVal nShortSegmentTop As Integer, ByVal fShortCutoffTop As Single, ByVal nShortMinSamples As Integer, ByVal afData(,) As Single, ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByRef oSignals As ZenveLor.CVotingSignalsBase) As Boolean
        Dim i As Integer
        Dim lRec As Integer
        Dim nVariableIndex As Integer
        Dim nVarBin As Integer
        Dim nBin As Integer
        Dim nNumSamples As Integer
        Dim nDDRec As Integer
        Dim amGridPts(,) As Single
        Dim afGrid(,) As Single
        Dim anDDSamples() As Integer
        Dim nTotalBins As Integer
        Dim lLongStartBin As Integer
        Dim lLongEndBin As Integer
        Dim lShortStartBin As Integer
        Dim lShortEndBin As Integer
        Dim nHigh As Integer
        Dim nLow As Integer
        Dim fHigh As Single
        Dim fLow As Single
        Dim fThreshold As Single
        Dim fDataSample As Single
        Dim bTrained As Boolean
        Dim bEmpiricalAnalysis As Boolean
        Dim bMatch As Boolean
        Dim bUseSymbolLookup As Boolean
        Dim colLookup As SortedList
        Dim oData As DataTable
        Dim oConn As VelnoMex.CADOConnection
        Dim oLookUp As TypeScopeLookup
        Dim oVar As modAIUtils.TypeInput
        Dim onVarType As VelnoMex.modAITypes.enuAIMeasurementType
        Dim sSymbol As String
        Dim sSQL As String
        Dim sTable As String
        Dim anRets() As Integer
        Dim anDirection() As Integer
        Dim nNumRets As Integer
        Dim anNumSamples2() As Integer
        Dim anNumSamplesT() As Integer
        Dim anVotes() As Short
        Dim anVotesT() As Short

        ' Requires Data and Grid tables; this path does not check mbEnabled.
        If Trained(False) = False Then Return False

        If oDP.Period.TimeBased = False Then Return False

        bUseSymbolLookup = bSymbol

        If bSymbol Then

            sSymbol = GetSymbol(oDP)

            If LoadGrid(sSymbol) = False Then
                'If not trained, then fallback to the global lookup table
                If LoadGrid("") Then
                    bUseSymbolLookup = False
                Else
                    Return False
                End If
            End If

        End If

        ' Segment sizes count bins outward from the middle. With 10 bins, a long top segment of 2
        ' gives end bin 5 - 2 + 1 = 4, which checks bin index 10 - 4 = 6. A bottom segment of 2
        ' gives start bin 4, which checks bin 3. These mirror each other around the middle. CInt
        ' rounds halves to even, so 7 bins give a middle of 4 and 5 bins a middle of 2.
        nTotalBins = manBins(mnNumVariables)

        lLongEndBin = CInt(nTotalBins / 2) - nLongSegmentTop + 1
        lLongStartBin = CInt(nTotalBins / 2) - nLongSegmentBottom + 1

        lShortEndBin = CInt(nTotalBins / 2) - nShortSegmentTop + 1
        lShortStartBin = CInt(nTotalBins / 2) - nShortSegmentBottom + 1

        ' A top segment larger than half the bins would point past the upper end, so no signals
        ' are produced.
        If lLongEndBin <= 0 OrElse lShortEndBin <= 0 Then Return False

        ' Fetches the existing votes so that only voted records are examined and SetVoteLine can
        ' write the votes back with the new signals.
        oSignals.VotedSignals(oDP.Periodicity, oDP.Compression, anNumSamples2, anNumSamplesT, anVotes, anVotesT)

        ' Rows are indexed directly by record number, so rows below lStartRec are allocated but
        ' unused.
        ReDim amGridPts(lEndRec, nTotalBins - 1)
        ReDim anDDSamples(lEndRec)

        afGrid = mafGrid

        ' Per-symbol data is built from the symbol's own Data rows and cached, the same way as in
        ' CalculateScope's historical branch.
        If bUseSymbolLookup Then

            If mcolSymbolLookup.ContainsKey(sSymbol) Then
                colLookup = mcolSymbolLookup.Item(sSymbol)
                afGrid = mcolSymbolGrid.Item(sSymbol)
                bEmpiricalAnalysis = True
            Else
                oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
                oConn.Open()

                CreateGrid(sSymbol, oConn)
                afGrid = mcolSymbolGrid.Item(sSymbol)

                bEmpiricalAnalysis = CreateLookup(oConn, sSymbol, afGrid, colLookup)

                oConn.Close()
                oConn.Dispose()

                If bEmpiricalAnalysis Then
                    mcolSymbolLookup.Add(sSymbol, colLookup)
                End If

            End If

        Else

            If mcolGlobalLookup IsNot Nothing AndAlso mcolGlobalLookup.Values.Count > 0 Then
                bEmpiricalAnalysis = True
            Else
                bEmpiricalAnalysis = False
            End If

            colLookup = mcolGlobalLookup

        End If

        ' Without a lookup, every Data row is compared with every voted record in range, costing
        ' Data rows × records × measurements comparisons.
        If bEmpiricalAnalysis = False Then

            sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.DATA_TABLE
            sSQL = "SELECT * FROM [" & sTable & "]"
            ' When the symbol had no stored grid, bUseSymbolLookup is False here and rows of all
            ' symbols are matched.
            If bUseSymbolLookup Then
                sSQL &= " WHERE Symbol = '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "'"
            End If

            oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            bTrained = oConn.TableExists(sTable)
            If bTrained Then
                oData = oConn.GetDataTable(sSQL, sTable)
            End If

            oConn.Close()
            oConn.Dispose()
            oConn = Nothing

            If bTrained = False Then Return False

            If oData Is Nothing Then Return False

            'Match the historical table against each voted record
            'and count the high/low range of each match

            For i = 0 To oData.Rows.Count - 1

                ' The record loop sits inside the row loop, so counts for a record build up across
                ' rows; normalization waits until all rows are processed.
                For lRec = lStartRec To lEndRec

                    ' Unlike CalculateScope, measurements are read at nDDRec itself here, with no
                    ' shift to the previous record for the previous-close anchor.
                    If oDP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily AndAlso oDP.Compression = 1 Then
                        nDDRec = lRec
                    Else
                        nDDRec = oDailyDP.FindRecordByDate(oDP.Date(lRec))
                    End If

                    If nDDRec >= 0 Then

                        ' Records without a long or short vote are skipped entirely, so they get
                        ' no counts and no signal.
                        If modAIUtils.IsVotedRec(lRec, anNumSamples2, anNumSamplesT, True) OrElse modAIUtils.IsVotedRec(lRec, anNumSamples2, anNumSamplesT, False) Then

                            bMatch = True

                            For nVariableIndex = 0 To mnNumVariables - 1

                                'Is this variable part of the TradeScope model?
                                oVar = CType(mcolVariables.Item(nVariableIndex + 1), modAIUtils.TypeInput)
                                onVarType = oVar.nType

                                ' lRec comes from a range the caller supplies, so a negative start
                                ' fails the match instead of indexing oDP with a negative record.
                                If lRec >= 0 Then

                                    fThreshold = afData(nVariableIndex + 1, nDDRec)
                                    fDataSample = CSng(oData.Rows(i)(VARIABLE & (nVariableIndex + 1).ToString))

                                    If onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary OrElse onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then

                                        ' test for boolean and tristate measurements

                                        If fThreshold = Single.MinValue Then
                                            fThreshold = 0
                                        End If

                                        If fDataSample = fThreshold Then
                                            ' matches current sample value
                                        Else
                                            bMatch = False
                                            Exit For
                                        End If
                                    Else

                                        ' The same bin boundaries as the SQL clauses in
                                        ' CalculateScope: the lowest bin is "<= first boundary",
                                        ' middle bins are "> previous and <= current", and the top
                                        ' bin is ">= last boundary".
                                        nVarBin = DiscretizeSample(fThreshold, nVariableIndex, afGrid)

                                        If nVarBin = 0 Then

                                            ' test for out of range on low side

                                            If fDataSample <= afGrid(nVariableIndex, nVarBin) Then

                                                ' matches current sample value

                                            Else

                                                bMatch = False
                                                Exit For

                                            End If

                                        ElseIf nVarBin < manBins(nVariableIndex) - 1 Then

                                            ' test for in range

                                            If fDataSample > afGrid(nVariableIndex, nVarBin - 1) AndAlso fDataSample <= afGrid(nVariableIndex, nVarBin) Then

                                                ' matches current sample value

                                            Else

                                                bMatch = False
                                                Exit For

                                            End If

                                        Else

                                            ' test for out of range on high side

                                            If fDataSample >= afGrid(nVariableIndex, nVarBin - 1) Then

                                                ' matches current sample value

                                            Else

                                                bMatch = False
                                                Exit For

                                            End If

                                        End If

                                    End If

                                Else
                                    bMatch = False
                                    Exit For
                                End If
                            Next

                            ' A row matching all measurements adds one to each target bin between
                            ' its low and high bins, and one to the record's sample count.
                            If bMatch Then

                                fHigh = CSng(oData.Rows(i)("High"))
                                fLow = CSng(oData.Rows(i)("Low"))

                                nHigh = DiscretizeSample(fHigh, mnNumVariables, afGrid)
                                nLow = DiscretizeSample(fLow, mnNumVariables, afGrid)

                                For nBin = nLow To nHigh
                                    amGridPts(lRec, nBin) += 1
                                Next

                                anDDSamples(lRec) += 1

                            End If

                        End If

                    End If
                Next
            Next

        ElseIf Not colLookup Is Nothing AndAlso colLookup.Values.Count > 0 Then

            'Need to find the records

            For lRec = lStartRec To lEndRec

                ' GetScopeLookup maps lRec to the daily record itself, because here oDP may be
                ' intraday.
                If GetScopeLookup(oDP, oDailyDP, afData, lRec, colLookup, afGrid, oLookUp) Then

                    For nBin = 0 To nTotalBins - 1
                        amGridPts(lRec, nBin) = oLookUp.afProbability(nBin)
                    Next

                    anDDSamples(lRec) = oLookUp.nNumSamples

                End If

            Next

        End If

        ' Records with no samples are skipped, so they can never produce a signal.
        For lRec = lStartRec To lEndRec

            nNumSamples = anDDSamples(lRec)

            If nNumSamples > 0 Then
                ' Rescaling applies only to raw counts from the data table. Lookup entries
                ' are already percentages and are used as stored.
                If bEmpiricalAnalysis = False Then

                    For nBin = 0 To nTotalBins - 1
                        amGridPts(lRec, nBin) = amGridPts(lRec, nBin) / nNumSamples * 100
                    Next

                End If

                ' Long is tested first; a record voted long is not also tested for short, even if
                ' it is voted both ways.
                If modAIUtils.IsVotedRec(lRec, anNumSamples2, anNumSamplesT, True) Then

                    ' Long needs enough samples, a high enough percentage in the upper checked bin
                    ' (price reached that far up) and a low enough percentage in the lower checked
                    ' bin.
                    If nNumSamples >= nLongMinSamples AndAlso lLongEndBin <= nTotalBins AndAlso amGridPts(lRec, nTotalBins - lLongEndBin) >= fLongCutoffTop AndAlso lLongStartBin <= nTotalBins AndAlso amGridPts(lRec, lLongStartBin - 1) <= fLongCutoffBottom Then
                        modAIUtils.AddSignal(lRec, True, anRets, anDirection, nNumRets)
                    End If

                ElseIf modAIUtils.IsVotedRec(lRec, anNumSamples2, anNumSamplesT, False) AndAlso nNumSamples >= nShortMinSamples AndAlso lShortStartBin <= nTotalBins AndAlso amGridPts(lRec, lShortStartBin - 1) >= fShortCutoffBottom AndAlso lShortEndBin <= nTotalBins AndAlso amGridPts(lRec, nTotalBins - lShortEndBin) <= fShortCutoffTop Then

                    modAIUtils.AddSignal(lRec, False, anRets, anDirection, nNumRets)

                End If

            End If

        Next

        ' No signals were added, so the vote line is left as it was and the function returns
        ' False.
        If anDirection Is Nothing Then Return False

        oSignals.SetVoteLine(oDP.Periodicity, oDP.Compression, oDP.NumRec, anDirection.Length, anRets, anDirection, anVotes, anVotesT)

        Return True

    End Function

    ''' <summary>
    ''' Builds the lookup key for one record and fetches the matching entry. The key has one value
    ''' per measurement joined with ";": the raw 0/1/2 for binary or trinary measurements
    ''' (Single.MinValue read as 0), otherwise the bin index against afGrid. For example "1;2;0".
    ''' The format must match CreateLookup and LoadLookup exactly. Returns False when the record
    ''' cannot be mapped or the key is absent.
    ''' </summary>
    Private Function GetScopeLookup(ByVal oDP As ZenveLor.CNSDPBase, ByVal oDailyDP As ZenveLor.CNSDPBase, ByVal afData(,) As Single, ByVal nRec As Integer, ByVal colLookUp As SortedList, ByVal afGrid(,) As Single, ByRef oLookUp As TypeScopeLookup) As Boolean
        Dim nVariableIndex As Integer
        Dim nVariableValue As Integer
        Dim nDDRec As Integer
        Dim fThreshold As Single
        Dim sKey As String
        Dim onVarType As VelnoMex.modAITypes.enuAIMeasurementType

        sKey = ""

        For nVariableIndex = 0 To mnNumVariables - 1

            onVarType = CType(mcolVariables.Item(nVariableIndex + 1), modAIUtils.TypeInput).nType


            ' A daily oDP indexes afData directly. Otherwise an nRec past oDP's end maps to the
            ' last daily record, a negative nRec fails, and other records are found by date.
            If oDP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily AndAlso oDP.Compression = 1 Then
                nDDRec = nRec
            Else
                ' The record mapping sits inside the measurement loop and gives the same nDDRec on
                ' every pass.
                If nRec >= oDP.NumRec Then
                    nDDRec = oDailyDP.NumRec - 1
                ElseIf nRec < 0 Then
                    Return False
                Else
                    nDDRec = oDailyDP.FindRecordByDate(oDP.Date(nRec))
                End If
            End If

            If nDDRec < 0 Then

                'No data so we exit
                Return False


            End If

            fThreshold = afData(nVariableIndex + 1, nDDRec)

            If onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary OrElse onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then

                If fThreshold = Single.MinValue Then
                    nVariableValue = 0
                Else
                    nVariableValue = CInt(fThreshold)
                End If

            Else

                nVariableValue = DiscretizeSample(fThreshold, nVariableIndex, afGrid)

            End If

            sKey &= nVariableValue.ToString

            If nVariableIndex < mnNumVariables - 1 Then
                sKey &= ";"
            End If

        Next

        ' SortedList.Item unboxes a copy of the stored structure, but its afProbability array is
        ' the same object as the cached one, so callers must not change it.
        If colLookUp.Contains(sKey) Then
            oLookUp = colLookUp.Item(sKey)
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Rebuilds mcolTimeframes from goVote's periods, ordered by the CPeriod comparer. With no
    ''' goVote the existing list is kept, and a repeated period makes SortedList.Add throw.
    ''' </summary>
    Private Sub GetTimeframes()
        Dim i As Integer
        Dim nNumTimeframes As Integer

        If goVote Is Nothing Then Exit Sub

        nNumTimeframes = goVote.NumPeriods

        mcolTimeframes = New SortedList(New VelnoMex.CPeriod, nNumTimeframes)

        For i = 0 To nNumTimeframes - 1

            mcolTimeframes.Add(goVote.Period(i), goVote.Period(i))

        Next

    End Sub

    ''' <summary>
    ''' Chooses the training window per symbol from the global back-test settings. It ends at the
    ''' back-test end date and spans nLenBT records when floating, or the fixed start-to-end record
    ''' span otherwise. For example, with the end date at record 500 and a period of 250, it gives
    ''' start 250 and count 250. An end date before the period or not found starts at 0, and a
    ''' negative count becomes 0.
    ''' </summary>
    Private Sub GetDataCollectionRecords(ByVal oDP As ZenveLor.CNSDPBase, ByRef nStartRec As Integer, ByRef nNumRec As Integer)
        Dim dStartDate As Date
        Dim nNumDPRec As Integer
        Dim lEndRec As Integer
        Dim lStartRec As Integer
        Dim nPeriod As Integer
        Dim oSettings As ZenveLor.TypeAnalyzeSettings

        ' Only the back-test dates and lengths are read from oSettings.
        goWorld.GetAnalyzeSettings(Nothing, ZenveLor.enuPeriodicity.enuPeriodInvalid, 0, oSettings)

        If oSettings.bFloatingBacktest Then

            dStartDate = oSettings.dBTEndDate

            nPeriod = oSettings.nLenBT

        Else

            dStartDate = oSettings.dBTFixedEndDate


            ' Unfound fixed dates are clamped to record 0, so a missing start date makes the
            ' period run from the first record.
            lStartRec = Math.Max(oDP.FindRecordByDate(oSettings.dBTFixedStartDate), 0)
            lEndRec = Math.Max(oDP.FindRecordByDate(oSettings.dBTFixedEndDate), 0)

            nPeriod = lEndRec - lStartRec

        End If

        nNumDPRec = oDP.FindRecordByDate(dStartDate)

        If nNumDPRec > nPeriod Then

            nStartRec = nNumDPRec - nPeriod
            nNumRec = nPeriod

        Else

            nStartRec = 0
            nNumRec = nNumDPRec

        End If

        ' A negative record from FindRecordByDate ends up as a count of 0, so CollectData gets an
        ' empty range.
        If nNumRec < 1 Then nNumRec = 0

    End Sub

    ''' <summary>
    ''' Stamps the build date into the ini "Results" section, which is table msName for a strategy
    ''' scope and "Ini" for a stand-alone one.
    ''' </summary>
    Private Sub SaveResults()
        Dim oIni As VelnoMex.CIni

        oIni = New VelnoMex.CIni(msPath, IIf(mbStrategy, msName, "Ini"))
        oIni.SaveData("Results", "Last Run", mdDateBuilt)
        oIni.Dispose()

    End Sub

    ''' <summary>
    ''' Removes this scope's generated measurement scripts. Strategy scopes delegate by script root
    ''' name. Stand-alone scopes delete every TradeScopes script file whose file name starts with
    ''' the trimmed scope name, compared case-insensitively.
    ''' </summary>
    Private Sub DeleteScripts()
        Dim i As Integer

        If mbStrategy Then
            CStrategyManager.DeleteScriptsOfThisBlock(msStrategy, msVBARootName)
        Else
            Dim sFiles() As String
            Dim sPhrases() As String

            sFiles = VTVBA110.CIDE.GetScriptFilesForProject(ZenveLor.enuVBACompileProject.enuCompileTradeScopes, msName)

            For i = 0 To sFiles.Length - 1

                sPhrases = Split(sFiles(i), "\", -1)

                ' InStr returning 1 means the file name starts with msName.
                If InStr(sPhrases(sPhrases.Length - 1).Trim, msName.Trim, CompareMethod.Text) = 1 Then

                    VTVBA110.CIDE.DeleteScriptWithFullPath((sFiles(i)))

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Persists the measurement definitions and settings. It drops and recreates the Measurements
    ''' and SystemParams tables, writes the in-memory sheets through CopyAdd and Update, and then
    ''' writes the ini settings.
    ''' </summary>
    Private Sub SaveSettings()
        Dim sql As String
        Dim dtTable As DataTable
        Dim oConn As VelnoMex.CADOConnection
        Dim oIni As VelnoMex.CIni
        Dim sTableName As String

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()

        ' bDelete True forces a fresh schema, so the rows written next are the complete set.
        CreateAllTables(oConn, True)

        oConn.Close()

        'Measurement Sheets
        sTableName = IIf(mbStrategy, msName & "_", "") & CTradeScope.MEASUREMENTS_TABLE
        sql = "SELECT * FROM [" & sTableName & "] ORDER BY Number ASC"

        ' CopyAdd produces a copy whose rows are all new, so Update inserts every row into the
        ' recreated table.
        dtTable = VelnoMex.CADOConnection.CopyAdd(mdtMeasurements)
        oConn.Update(dtTable, sql)

        dtTable.Dispose()
        dtTable = Nothing

        'SystemParams Sheets
        sTableName = IIf(mbStrategy, msName & "_", "") & CTradeScope.SYSTEMPARAMS_TABLE
        sql = "SELECT * FROM [" & sTableName & "] ORDER BY Number ASC, Parameter ASC"

        dtTable = VelnoMex.CADOConnection.CopyAdd(mdtSystemParams)
        oConn.Update(dtTable, sql)

        dtTable.Dispose()
        dtTable = Nothing

        oConn.Dispose()
        oConn = Nothing

        ' Stand-alone scopes keep settings in an "Ini" table of their own database; strategy
        ' scopes use a table named after the scope.
        oIni = New VelnoMex.CIni(msPath, IIf(mbStrategy, msName, "Ini"))
        SaveINISettings(oIni)
        oIni.Dispose()

    End Sub

    ''' <summary>
    ''' Writes the same Settings keys LoadINISettings reads, except Enabled (written by the Enabled
    ''' setter) and Last Run (written by SaveResults).
    ''' </summary>
    Friend Sub SaveINISettings(ByVal oIni As VelnoMex.CIni)
        oIni.SaveData("Settings", "Template", msTemplate)
        oIni.SaveData("Settings", "Oulook", mnOutlook)
        oIni.SaveData("Settings", "Anchor", mnAnchor)
        oIni.SaveData("Settings", "PriceUnit", mnPriceUnit)
        oIni.SaveData("Settings", "ATRPeriod", mnATRPeriod)
        oIni.SaveData("Settings", "Description", msDescription)
        oIni.SaveData("Settings", "BinningMethod", mtBinSettings.nBinningMethod)
        oIni.SaveData("Settings", "NumBinsSamples", mtBinSettings.nNumBinsSamples)
        oIni.SaveData("Settings", "MinBin", mtBinSettings.fMinBin)
        oIni.SaveData("Settings", "MaxBin", mtBinSettings.fMaxBin)
        oIni.SaveData("Settings", "NumBinsSize", mtBinSettings.nNumBinsSize)
        oIni.SaveData("Settings", "CustomBoundaries", mtBinSettings.sCustomBoundaries)
    End Sub

    Public Sub LoadSettings()
        Dim oIni As VelnoMex.CIni
        Dim sNativeInfo As String = String.Empty

        Try
            oIni = New VelnoMex.CIni(msPath, IIf(mbStrategy, msName, "Ini"))
            LoadINISettings(oIni)

            oIni.Dispose()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub

    ''' <summary>
    ''' Reads every setting with its default: template "None", outlook 5, previous-close anchor, ATR
    ''' units with period 10, and equal-size target bins (5 bins from -2 to 2; custom bounds "20,
    ''' 50, 80"). Enabled defaults to False and the build date to now.
    ''' </summary>
    Public Sub LoadINISettings(ByVal oIni As VelnoMex.CIni)
        Dim sNativeInfo As String = String.Empty

        Try
            'General Settings
            msTemplate = oIni.LoadData("Settings", "Template", "None")
            mnOutlook = oIni.LoadData("Settings", "Oulook", 5)
            ' Strategy scopes always anchor on the current price, whatever the ini holds.
            If mbStrategy Then
                mnAnchor = CTradeScope.enuScopeAnchor.enuCurrentPrice
            Else
                mnAnchor = oIni.LoadData("Settings", "Anchor", CTradeScope.enuScopeAnchor.enuPreviousClose)
            End If
            mnPriceUnit = oIni.LoadData("Settings", "PriceUnit", enuPriceUnit.enuPriceUnitNone)
            mnATRPeriod = oIni.LoadData("Settings", "ATRPeriod", 10)
            msDescription = oIni.LoadData("Settings", "Description", String.Empty)
            mtBinSettings.nBinningMethod = oIni.LoadData("Settings", "BinningMethod", VelnoMex.modAITypes.enuBinningMethod.enuEqualSize)
            mtBinSettings.nNumBinsSamples = oIni.LoadData("Settings", "NumBinsSamples", 5)
            mtBinSettings.fMinBin = oIni.LoadData("Settings", "MinBin", -2.0F)
            mtBinSettings.fMaxBin = oIni.LoadData("Settings", "MaxBin", 2.0F)
            mtBinSettings.nNumBinsSize = oIni.LoadData("Settings", "NumBinsSize", 5)
            mtBinSettings.sCustomBoundaries = oIni.LoadData("Settings", "CustomBoundaries", "20, 50, 80")

            ' Read here but written only by the Enabled setter, so SaveINISettings leaves it
            ' untouched.
            mbEnabled = oIni.LoadData("Settings", "Enabled", False)

            ' With no stored Last Run the build date becomes the load time, not an empty date.
            mdDateBuilt = oIni.LoadData("Results", "Last Run", Date.Now)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Sub

    ''' <summary>
    ''' Loads the grid rows stored for sSymbol, using the empty string for the global grid, into
    ''' manBins and mafGrid. Row i is taken as measurement i, and the row after the last measurement
    ''' as the target, in the order SaveGrid inserted them with IDs 1..N+1. Returns True only when
    ''' at least one row was read; a missing table or no rows returns False.
    ''' </summary>
    Private Function LoadGrid(ByVal sSymbol As String) As Boolean
        Dim oData As DataTable
        Dim oConn As VelnoMex.CADOConnection
        Dim i As Integer
        Dim l2 As Integer
        Dim l As Integer
        Dim sSQL As String
        Dim sTableName As String
        Dim onVarType As VelnoMex.modAITypes.enuAIMeasurementType

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)

        ' mnNumVariables and manBins are reset before the query, so a failed load still leaves
        ' manBins at zeros.
        mnNumVariables = mcolVariables.Count
        ReDim manBins(mnNumVariables)

        sTableName = IIf(mbStrategy, msName & "_", "") & CTradeScope.GRID_TABLE

        sSQL = "SELECT * FROM [" & sTableName & "] WHERE Symbol = '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "'"

        oConn.Open()

        If oConn.TableExists(sTableName) Then
            oData = oConn.GetDataTable(sSQL, sTableName)
            If oData IsNot Nothing Then

                For i = 0 To oData.Rows.Count - 1
                    manBins(i) = CInt(oData.Rows(i)("Bins"))


                    ' Rows beyond the measurement count are treated as continuous, which is how
                    ' the target row is stored.
                    If i < mnNumVariables Then
                        onVarType = CType(mcolVariables.Item(i + 1), modAIUtils.TypeInput).nType
                    Else
                        onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous
                    End If

                    ' Binary and trinary rows store one value per state (2 or 3), while continuous
                    ' rows store bins minus one boundaries.
                    If onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary OrElse onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then

                        mnNumBoundaries = System.Math.Max(mnNumBoundaries, manBins(i))

                    Else
                        mnNumBoundaries = System.Math.Max(mnNumBoundaries, manBins(i) - 1)

                    End If

                Next

                ' mafGrid is replaced even when no rows came back, which is why callers reload the
                ' global grid after a failed symbol load.
                ReDim mafGrid(mnNumVariables, mnNumBoundaries - 1)

                For i = 0 To oData.Rows.Count - 1

                    If i < mnNumVariables Then
                        onVarType = CType(mcolVariables.Item(i + 1), modAIUtils.TypeInput).nType
                    Else
                        onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous
                    End If

                    If onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary OrElse onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then

                        l = manBins(i)

                    Else

                        l = manBins(i) - 1

                    End If

                    ' Only the stored Bound columns for this row are read; the rest of the row
                    ' stays zero.
                    For l2 = 0 To l - 1
                        mafGrid(i, l2) = CSng(oData.Rows(i)("Bound" & CStr(l2)))
                    Next

                Next

                ' Setting the function name records the result; missing tables leave the default
                ' False.
                LoadGrid = oData.Rows.Count > 0

                oData.Dispose()
                oData = Nothing

            End If
        End If

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

    End Function

    ''' <summary>
    ''' Rebuilds mcolGlobalLookup from the Lookup table. Probability1..B are stored as percentages
    ''' and Variable1..N as the discretized values that form the key. It needs manBins and
    ''' mnNumVariables from LoadGrid, and a row whose key repeats makes SortedList.Add throw.
    ''' Returns True when rows were read.
    ''' </summary>
    Private Function LoadLookup() As Boolean
        Dim i As Integer
        Dim l As Integer
        Dim oConn As VelnoMex.CADOConnection
        Dim sTablename As String
        Dim sSQL As String
        Dim oData As DataTable
        Dim anClassif() As Integer
        Dim afProbabilities() As Single
        Dim nTotalBins As Integer
        Dim oLookUp As TypeScopeLookup
        Dim sBitString As String

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)

        ' The old lookup is discarded even when the table is missing, leaving an empty list that
        ' the analysis paths treat as "no lookup".
        mcolGlobalLookup = New SortedList()

        ' When LoadGrid found nothing, manBins holds zeros and each entry gets an empty
        ' probability array.
        nTotalBins = manBins(mnNumVariables)

        sTablename = IIf(mbStrategy, msName & "_", "") & CTradeScope.LOOKUP_TABLE
        sSQL = "SELECT * FROM [" & sTablename & "]"
        oConn.Open()
        If oConn.TableExists(sTablename) Then
            oData = oConn.GetDataTable(sSQL, sTablename)

            If oData IsNot Nothing Then

                For i = 0 To oData.Rows.Count - 1

                    ReDim afProbabilities(nTotalBins - 1)
                    ReDim anClassif(mnNumVariables - 1)

                    sBitString = ""

                    For l = 1 To nTotalBins

                        ' Column numbers are one-based while array slots are zero-based.
                        afProbabilities(l - 1) = oData.Rows(i)("Probability" & CStr(l))

                    Next

                    For l = 1 To mnNumVariables
                        anClassif(l - 1) = CInt(oData.Rows(i).Item(VARIABLE & CStr(l)))
                        sBitString &= anClassif(l - 1).ToString()
                        If l < mnNumVariables Then
                            sBitString &= ";"
                        End If
                    Next

                    ' Fresh arrays each row keep entries independent, because the constructor
                    ' keeps the array reference.
                    oLookUp = New TypeScopeLookup(anClassif, nTotalBins)
                    oLookUp.nNumSamples = CInt(oData.Rows(i).Item("Samples"))
                    oLookUp.afProbability = afProbabilities
                    oLookUp.sKey = sBitString

                    ' The key format "v1;v2;...;vN" matches GetScopeLookup, so lookups succeed
                    ' only when both use the same measurement order.
                    mcolGlobalLookup.Add(sBitString, oLookUp)

                Next

                LoadLookup = oData.Rows.Count > 0

                oData.Dispose()
                oData = Nothing

            End If
        End If

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

    End Function

    ''' <summary>
    ''' Reloads the measurement and parameter sheets, creating empty tables when missing, and links
    ''' them in mdsData on Number. Previously held tables are disposed first.
    ''' </summary>
    Private Sub LoadMeasurements()

        Dim oConn As VelnoMex.CADOConnection
        Dim sTableName As String
        Dim sSQL As String

        'Load Measurements
        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)

        oConn.Open()

        If Not mdtMeasurements Is Nothing Then mdtMeasurements.Dispose()
        If Not mdtSystemParams Is Nothing Then mdtSystemParams.Dispose()
        If Not mdsData Is Nothing Then mdsData.Dispose()

        ' bDelete False only creates missing tables, so existing definitions are kept.
        CreateAllTables(oConn, False)

        'Measurement Sheets
        sTableName = IIf(mbStrategy, msName & "_", "") & CTradeScope.MEASUREMENTS_TABLE
        sSQL = "SELECT * FROM [" & sTableName & "] ORDER BY Number ASC"

        mdtMeasurements = oConn.GetDataTable(sSQL, sTableName)

        'SystemParams Sheets
        sTableName = IIf(mbStrategy, msName & "_", "") & CTradeScope.SYSTEMPARAMS_TABLE
        sSQL = "SELECT * FROM [" & sTableName & "] ORDER BY Number ASC, Parameter ASC"

        mdtSystemParams = oConn.GetDataTable(sSQL, sTableName)

        ' The relation joins each measurement to its parameter rows; InitInputs reads both sheets
        ' afterwards.
        mdsData = CADOConnection.ConnectTables("Parameters", mdtMeasurements, "Number", mdtSystemParams, "Number")

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

    End Sub

    ''' <summary>
    ''' Collects training rows for one symbol over records nStartRec up to but not including
    ''' nEndRec. It computes the measurement values and the highest-high and lowest-low series with
    ''' period mnOutlook, then hands them to FormatAndSaveData. Any failing step silently skips the
    ''' symbol.
    ''' </summary>
    Private Sub CollectData(ByVal oDP As ZenveLor.COTDPBase, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal colTimeFrames As SortedList, ByVal oConn As VelnoMex.CADOConnection)
        Dim afData(,) As Single
        Dim abMissing(,) As Boolean
        Dim oIndi As VTIndi110.CIndicatorLib
        Dim afHigh() As Single
        Dim afLow() As Single

        oIndi = New VTIndi110.CIndicatorLib

        ' The count passed is nEndRec - nStartRec, so afData covers exactly the collection window.
        If modAIUtils.UploadData(mcolVariables, oDP, nStartRec, nEndRec - nStartRec, msVBABaseName, afData, abMissing, VelnoMex.modAITypes.enuAIType.enuTradeScope, False, colTimeFrames, Nothing, Nothing) = False Then
            Exit Sub
        End If

        ' The outlook period of these series is what makes each stored High/Low a range over the
        ' next mnOutlook bars.
        If oIndi.indHighestHigh(nStartRec, nEndRec - nStartRec, oDP.ArrHigh, mnOutlook, afHigh) = False Then Exit Sub
        If oIndi.indLowestLow(nStartRec, nEndRec - nStartRec, oDP.ArrLow, mnOutlook, afLow) = False Then Exit Sub

        If FormatAndSaveData(oDP, nStartRec, nEndRec - nStartRec, afData, afHigh, afLow, oConn) = False Then Exit Sub

    End Sub

    ''' <summary>
    ''' Returns the bin index of fDataSample in row nVariableIndex: the first boundary greater than
    ''' the value gives its index. With boundaries 0.5, 1.0 and 1.5, a value of 0.1 gives 0 and 1.2
    ''' gives 2. A value above all boundaries leaves the For counter one past its end, giving the
    ''' last bin (3). Missing markers give 0.
    ''' </summary>
    Private Function DiscretizeSample(ByVal fDataSample As Single, ByVal nVariableIndex As Integer, ByVal afGrid(,) As Single) As Integer
        ' if data value is FLT_MIN, skip processing for this variable

        If fDataSample <= Single.MinValue OrElse fDataSample >= Single.MaxValue Then Return 0

        ' search for bin containing current data sample

        Dim lBin As Integer

        ' Only manBins - 1 boundaries are scanned, so trailing zero padding in the row is never
        ' compared.
        For lBin = 0 To manBins(nVariableIndex) - 2

            If fDataSample < afGrid(nVariableIndex, lBin) Then Exit For

        Next

        ' After a completed For loop, lBin equals manBins - 1, which is the top bin.
        Return lBin

    End Function

    ''' <summary>
    ''' Computes the bin counts and mnNumBoundaries from the binning settings alone, without any
    ''' data, and then creates the Data, Grid and Lookup tables sized from them. mnNumVariables must
    ''' already be set, because manBins is sized from it before CreateDataTable refreshes it.
    ''' </summary>
    Friend Sub CreateTrainingTables(ByVal oConn As VelnoMex.CADOConnection)
        Dim i As Integer
        Dim asBounds() As String
        Dim oVar As modAIUtils.TypeInput
        Dim bFixed As Boolean
        Dim oBinning As VelnoMex.modAITypes.enuBinningMethod

        ' Reset because the grid width is the maximum over all rows.
        mnNumBoundaries = 0

        ' One extra slot for the target dimension at index mnNumVariables.
        ReDim manBins(mnNumVariables)

        ' fetch number of bins per variable
        For i = 0 To mnNumVariables

            ' mnNumVariables is the target row, whose binning comes from mtBinSettings instead of
            ' a TypeInput.
            If i < mnNumVariables Then 'NOT for training variables

                oVar = CType(mcolVariables.Item(i + 1), modAIUtils.TypeInput)
                bFixed = oVar.nType <> VelnoMex.modAITypes.enuAIMeasurementType.enuBinary AndAlso oVar.nType <> VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary
                oBinning = oVar.tBinSettings.nBinningMethod

            Else
                bFixed = True
                oBinning = mtBinSettings.nBinningMethod

            End If

            If bFixed Then

                Select Case oBinning

                    Case VelnoMex.modAITypes.enuBinningMethod.enuEqualSamples

                        If i = mnNumVariables Then
                            manBins(mnNumVariables) = mtBinSettings.nNumBinsSamples
                        Else
                            manBins(i) = oVar.tBinSettings.nNumBinsSamples
                        End If

                    Case VelnoMex.modAITypes.enuBinningMethod.enuEqualSize

                        If i = mnNumVariables Then
                            manBins(i) = mtBinSettings.nNumBinsSize
                        Else
                            manBins(i) = oVar.tBinSettings.nNumBinsSize
                        End If

                    Case VelnoMex.modAITypes.enuBinningMethod.enuCustomBoundaries

                        If i = mnNumVariables Then
                            asBounds = mtBinSettings.sCustomBoundaries.Split(",".ToCharArray)
                        Else
                            asBounds = oVar.tBinSettings.sCustomBoundaries.Split(",".ToCharArray)
                        End If

                        ' Custom bounds such as "20, 50, 80" give 3 boundaries and therefore 4
                        ' bins.
                        manBins(i) = asBounds.Length + 1

                End Select

                mnNumBoundaries = System.Math.Max(mnNumBoundaries, manBins(i) - 1)

            Else

                ' Binary or trinary rows store every state value (0, 1 and 2 for trinary), so
                ' their width is the full bin count.
                manBins(i) = 2

                If oVar.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then
                    manBins(i) = 3
                End If

                mnNumBoundaries = System.Math.Max(mnNumBoundaries, manBins(i))

            End If

        Next

        ' CreateDataTable fails if a Data table already exists, so callers must drop it first.
        CreateDataTable()

        oConn.Open()
        CreateGridTable(oConn)
        oConn.Close()

        CreateLookupTable()

    End Sub

    ''' <summary>
    ''' Ensures the Measurements and SystemParams tables exist. With bDelete it drops them first so
    ''' they are recreated empty; without it, only missing tables are created.
    ''' </summary>
    Friend Sub CreateAllTables(ByVal oConn As VelnoMex.CADOConnection, ByVal bDelete As Boolean)
        Dim sTable As String

        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.MEASUREMENTS_TABLE
        ' Both tables follow the same drop-then-create-if-missing pattern.
        If bDelete AndAlso oConn.TableExists(sTable) Then
            oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
        End If
        If Not oConn.TableExists(sTable) Then
            CreateMeasurementsTable(oConn)
        End If

        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.SYSTEMPARAMS_TABLE
        If bDelete AndAlso oConn.TableExists(sTable) Then
            oConn.ExecuteNonQuery("DROP TABLE [" & sTable & "]")
        End If
        If Not oConn.TableExists(sTable) Then
            CreateSystemParamsTable(oConn)
        End If

    End Sub

    ''' <summary>
    ''' One row per measurement keyed by Number, which also orders the sheet and links it to
    ''' SystemParams.
    ''' </summary>
    Private Sub CreateMeasurementsTable(ByVal oConn As VelnoMex.CADOConnection)
        Dim sSQL As String
        Dim sTable As String

        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.MEASUREMENTS_TABLE

        sSQL = "CREATE TABLE [" & sTable & "] ([Number]             INT NOT NULL, " &
        "[Measurement]         TEXT(255) NOT NULL, " &
        "[Symbol]              TEXT(255) NOT NULL, " &
        "[Timeframe]           INT NOT NULL, " &
        "[Dynamic]             BIT NOT NULL, " &
        "[Tolerance]           INT NOT NULL, " &
        "[Signal]              INT NOT NULL, " &
        "[Type]                INT NOT NULL, " &
        "[Method]              INT NOT NULL, " &
        "[BinsSamples]         INT NOT NULL, " &
        "[Min]                 SINGLE NOT NULL, " &
        "[Max]                 SINGLE NOT NULL, " &
        "[BinsSize]            INT NOT NULL, " &
        "[Custom]              TEXT(255) NOT NULL, " &
        "Primary Key ([Number]))"
        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' One row per measurement parameter; the composite key allows several parameters for each
    ''' Number.
    ''' </summary>
    Private Sub CreateSystemParamsTable(ByVal oConn As VelnoMex.CADOConnection)
        Dim sSQL As String
        Dim sTable As String

        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.SYSTEMPARAMS_TABLE

        sSQL = "CREATE TABLE [" & sTable & "] ([Number]             INT NOT NULL, " &
        "[Parameter]           INT NOT NULL, " &
        "[ParameterName]       TEXT(255) NOT NULL, " &
        "[Value]               SINGLE NOT NULL, " &
        "Primary Key ([Number], [Parameter]))"
        oConn.ExecuteNonQuery(sSQL)

    End Sub

    ''' <summary>
    ''' Creates the Data table with Symbol, Date, High and Low (target offsets) plus one FLOAT
    ''' column per measurement. It refreshes mnNumVariables from mcolVariables first, so the column
    ''' count matches the current measurements.
    ''' </summary>
    Private Sub CreateDataTable()
        Dim i As Integer
        Dim sSQL As String
        Dim oConn As VelnoMex.CADOConnection

        mnNumVariables = mcolVariables.Count

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)

        ' CREATE TABLE throws if the table exists; BuildScope calls DeleteData first.
        sSQL = "CREATE TABLE [" & IIf(mbStrategy, msName & "_", "") & CTradeScope.DATA_TABLE
        sSQL &= "] ([Symbol]               TEXT(255) NOT NULL, " &
        "[Date]                  DATE NOT NULL, " &
        "[High]                  FLOAT NOT NULL, " &
        "[Low]                   FLOAT NOT NULL"
        For i = 1 To mnNumVariables
            sSQL &= ", [Variable" & CStr(i) & "]   FLOAT NOT NULL"
        Next
        sSQL &= ")"
        oConn.Open()
        oConn.ExecuteNonQuery(sSQL)
        oConn.Close()

        oConn = Nothing

    End Sub

    ''' <summary>
    ''' Creates the Lookup table with a sample count, one probability column per target bin and one
    ''' column per discretized measurement. The target bin count must already be in
    ''' manBins(mnNumVariables).
    ''' </summary>
    Private Sub CreateLookupTable()
        Dim i As Integer
        Dim sSQL As String
        Dim oConn As VelnoMex.CADOConnection

        mnNumVariables = mcolVariables.Count

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)

        sSQL = "CREATE TABLE [" & IIf(mbStrategy, msName & "_", "") & CTradeScope.LOOKUP_TABLE
        sSQL &= "] ([Samples] INT NOT NULL"
        ' The Probability column count must equal the length of every afProbability array that
        ' SaveLookupToTable writes.
        For i = 1 To manBins(mnNumVariables)
            sSQL &= ", [Probability" & CStr(i) & "]   FLOAT NOT NULL"
        Next
        For i = 1 To mnNumVariables
            sSQL &= ", [Variable" & CStr(i) & "]   FLOAT NOT NULL"
        Next
        sSQL &= ")"
        oConn.Open()
        oConn.ExecuteNonQuery(sSQL)
        oConn.Close()

        oConn = Nothing

    End Sub

    ''' <summary>
    ''' Turns one symbol's window into Data rows. Each row holds the high and low offsets mnOutlook
    ''' bars ahead, relative to the anchor price, followed by the measurement values. Records too
    ''' close to the window end, or with any NaN or boundary-valued input, are dropped. Returns
    ''' False when no row survives; otherwise the rows go to SaveDataToTable.
    ''' </summary>
    Private Function FormatAndSaveData(ByVal oDP As ZenveLor.INSDP,
ByVal nStartRec As Integer,
ByVal nNumRec As Integer,
ByVal afData(,) As Single,
ByVal afHigh() As Single,
ByVal afLow() As Single,
ByVal oConn As VelnoMex.CADOConnection) As Boolean
        Dim nVariables As Integer
        Dim i As Integer
        Dim nRec As Integer
        Dim nVarIndex As Integer
        Dim amData(,) As Single
        Dim asInfo(,) As String
        Dim bNaN As Boolean
        Dim f0 As Single, f4 As Single
        Dim nDDRec As Integer
        Dim oVar As modAIUtils.TypeInput
        Dim sSym As String

        nVariables = mcolVariables.Count
        ' Rows 0 and 1 hold the high and low targets and rows 2..N+1 the measurements; columns are
        ' output rows, sized generously and trimmed below.
        ReDim amData(nVariables + 1, nStartRec + nNumRec)
        ReDim asInfo(1, nStartRec + nNumRec)

        ' format data sample

        sSym = GetSymbol(oDP)

        ' Starts one past nStartRec so the previous record (nRec - 1) used by the open anchor
        ' stays inside the window.
        For nRec = nStartRec + 1 To nStartRec + nNumRec - 1

            'Make sure that this record has the full outlook after it

            If nRec + mnOutlook + 1 < nStartRec + nNumRec Then

                ' The highest-high and lowest-low series are indexed by the absolute record
                ' number, as computed from nStartRec.
                bNaN = Single.IsNaN(afHigh(nRec)) Or afHigh(nRec) <= Single.MinValue Or afHigh(nRec) >= Single.MaxValue
                bNaN = bNaN Or Single.IsNaN(afLow(nRec)) Or afLow(nRec) <= Single.MinValue Or afLow(nRec) >= Single.MaxValue

                ' With the open anchor, the bar's open is the reference and the forward range
                ' starts from the previous record; otherwise the bar's close is the reference and
                ' the range starts at the bar itself.
                If mnAnchor = CTradeScope.enuScopeAnchor.enuOpen Then
                    f0 = oDP.Open(nRec)
                    nDDRec = nRec - 1
                Else
                    f0 = oDP.Close(nRec)
                    nDDRec = nRec
                End If

                ' Target offsets in the price unit. In ATR units with close 100, a later high of
                ' 106 and ATR 4, High = 1.5, and a low of 98 gives Low = -0.5. In percent, High =
                ' 6. With ATR or price at 0 or below, the targets are not written for that record.
                Select Case mnPriceUnit
                    Case enuPriceUnit.enuPriceUnitNone
                        f4 = oDP.ATREx(nDDRec, mnATRPeriod)
                        If f4 > 0 Then
                            amData(0, i) = (afHigh(nDDRec + mnOutlook) - f0) / f4
                            amData(1, i) = (afLow(nDDRec + mnOutlook) - f0) / f4
                        End If
                    Case enuPriceUnit.enuPriceUnitPercent
                        If f0 > 0 Then
                            amData(0, i) = (afHigh(nDDRec + mnOutlook) - f0) / f0 * 100
                            amData(1, i) = (afLow(nDDRec + mnOutlook) - f0) / f0 * 100
                        End If
                    Case enuPriceUnit.enuPriceUnitPoints
                        amData(0, i) = afHigh(nDDRec + mnOutlook) - f0
                        amData(1, i) = afLow(nDDRec + mnOutlook) - f0
                End Select

                For nVarIndex = 1 To nVariables

                    oVar = CType(mcolVariables.Item(nVarIndex), modAIUtils.TypeInput)
                    ' Trinary measurements under the open anchor take the previous record's value,
                    ' while the missing-value test below still checks the current record.
                    If oVar.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary AndAlso mnAnchor = enuScopeAnchor.enuOpen Then
                        amData(nVarIndex + 1, i) = afData(nVarIndex, nRec - 1)
                    Else
                        amData(nVarIndex + 1, i) = afData(nVarIndex, nRec)
                    End If

                    If afData(nVarIndex, nRec) <= Single.MinValue Or afData(nVarIndex, nRec) >= Single.MaxValue Or Single.IsNaN(afData(nVarIndex, nRec)) Then
                        bNaN = True
                    End If

                Next

                asInfo(0, i) = sSym
                asInfo(1, i) = VelnoMex.modDBUtils.DateFormatToUS(oDP.Date(nRec))

                ' i only advances for valid rows, so an invalid row's slot is overwritten by the
                ' next record.
                If bNaN = False Then
                    i += 1
                End If

            End If

        Next

        If i = 0 Then Return False

        ' ReDim Preserve may change only the last dimension, which is why output rows are the
        ' second index.
        ReDim Preserve amData(nVariables + 1, i - 1)
        ReDim Preserve asInfo(1, i - 1)

        SaveDataToTable(amData, asInfo, oConn)
        Return True

    End Function

    ''' <summary>
    ''' Inserts one row per sample column of afData with a separate INSERT each. The VALUES order
    ''' follows the explicit column list: Symbol, Date, High (afData row 0), Low (row 1), and then
    ''' VariableK (row K+1).
    ''' </summary>
    Private Sub SaveDataToTable(ByVal afData(,) As Single, ByVal asInfo(,) As String, ByVal oConn As VelnoMex.CADOConnection)
        Dim i As Integer
        Dim sSQL As String
        Dim nVariables As Integer
        Dim nRecs As Integer
        Dim sInsert As String
        Dim j As Integer

        sInsert = "INSERT INTO [" & IIf(mbStrategy, msName & "_", "") & CTradeScope.DATA_TABLE & "]"

        nVariables = mcolVariables.Count
        ' UBound gives the last index, so the loop below is inclusive.
        nRecs = UBound(afData, 2)


        sInsert &= " ([Symbol], [Date], [High], [Low]"
        For i = 1 To nVariables
            sInsert &= ", [Variable" & CStr(i) & "]"
        Next
        sInsert &= ") VALUES ('"

        For j = 0 To nRecs

            sSQL = sInsert & VelnoMex.modDBUtils.SQLFixup(asInfo(0, j)) & "', '" & VelnoMex.modDBUtils.SQLFixup(asInfo(1, j)) & "'"

            ' Runs to nVariables + 1 to include the two target rows ahead of the measurements.
            For i = 0 To nVariables + 1
                sSQL &= ", " & VelnoMex.modDBUtils.NumericToUS(afData(i, j))
            Next

            sSQL &= ")"
            oConn.ExecuteNonQuery(sSQL)

        Next

    End Sub

    ''' <summary>
    ''' Inserts every entry of mcolGlobalLookup into the Lookup table. It writes nothing when the
    ''' table is missing, so CreateLookupTable must run first, as in BuildScope. Each entry's arrays
    ''' must hold manBins(mnNumVariables) probabilities and mnNumVariables discrete values.
    ''' </summary>
    Private Sub SaveLookupToTable()
        Dim i As Integer
        Dim sSQL As String
        Dim nVariables As Integer
        Dim sInsert As String
        Dim oLookUp As TypeScopeLookup
        Dim oConn As VelnoMex.CADOConnection
        Dim sTable As String

        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.LOOKUP_TABLE

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()

        ' The INSERT column list is built once and reused for every entry.
        If oConn.TableExists(sTable) Then

            sInsert = "INSERT INTO [" & sTable & "]"

            nVariables = mcolVariables.Count

            sInsert &= " ([Samples]"
            For i = 1 To manBins(mnNumVariables)
                sInsert &= ", [Probability" & CStr(i) & "]"
            Next
            For i = 1 To nVariables
                sInsert &= ", [Variable" & CStr(i) & "]"
            Next
            sInsert &= ") VALUES ("

            ' The SortedList yields entries in key order.
            For Each oLookUp In mcolGlobalLookup.Values


                sSQL = sInsert & VelnoMex.modDBUtils.NumericToUS(oLookUp.nNumSamples)

                For i = 1 To manBins(mnNumVariables)
                    sSQL &= ", " & VelnoMex.modDBUtils.NumericToUS(oLookUp.afProbability(i - 1))
                Next

                For i = 0 To nVariables - 1
                    sSQL &= ", " & VelnoMex.modDBUtils.NumericToUS(oLookUp.anDiscreteData(i))
                Next

                sSQL &= ")"
                oConn.ExecuteNonQuery(sSQL)

            Next

        End If

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

    End Sub

    ''' <summary>
    ''' Writes the current mafGrid to the Grid table under sSymbol, replacing earlier rows for that
    ''' symbol. It writes one row per measurement plus the target, each with ID i+1, its bin count
    ''' and mnNumBoundaries boundary values. Callers set mafGrid first, as CreateGrid does for the
    ''' global grid.
    ''' </summary>
    Private Sub SaveGrid(ByVal sSymbol As String, ByVal oConn As VelnoMex.CADOConnection)
        Dim i As Integer
        Dim j As Integer
        Dim sSQL As String
        Dim sTable As String
        Dim nBins As Integer
        Dim sInsert As String

        CreateGridTable(oConn)
        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.GRID_TABLE

        ' Deleting before inserting keeps exactly one row per dimension for the symbol.
        sSQL = "DELETE FROM [" & sTable & "] WHERE [Symbol] = '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "'"
        oConn.ExecuteNonQuery(sSQL)

        For i = 0 To mnNumVariables

            ' The target row reports its bin count from manBins; binary and trinary measurements
            ' report fixed counts of 2 and 3.
            If i = mnNumVariables Then
                nBins = manBins(i)
            Else

                Select Case CType(mcolVariables.Item(i + 1), modAIUtils.TypeInput).nType

                    Case VelnoMex.modAITypes.enuAIMeasurementType.enuBinary
                        nBins = 2

                    Case VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary
                        nBins = 3

                    Case Else
                        nBins = manBins(i)

                End Select

            End If

            ' VALUES is positional, so it relies on CreateGridTable's column order: ID, Symbol,
            ' Bins, Bound0..
            sInsert = VelnoMex.modDBUtils.NumericToUS(i + 1) & ",'" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "'," & VelnoMex.modDBUtils.NumericToUS(nBins) & ","

            ' The Bound column count is fixed when the table is created. BuildScope drops the Grid
            ' table first, so the width matches the current mnNumBoundaries.
            For j = 0 To mnNumBoundaries - 1

                sInsert &= VelnoMex.modDBUtils.NumericToUS(mafGrid(i, j))

                If j < mnNumBoundaries - 1 Then sInsert &= ","

            Next

            sSQL = "INSERT INTO [" & sTable & "] VALUES(" & sInsert & ")"
            oConn.ExecuteNonQuery(sSQL)

        Next

    End Sub

    ''' <summary>
    ''' Creates the Grid table only when missing, with one Bound column per boundary of the widest
    ''' row as it stands at that moment.
    ''' </summary>
    Private Sub CreateGridTable(ByVal oConn As VelnoMex.CADOConnection)
        Dim i As Integer
        Dim sSQL As String
        Dim sTable As String

        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.GRID_TABLE

        ' An existing table keeps its old width even when mnNumBoundaries has changed.
        If oConn.TableExists(sTable) = False Then
            sSQL = "CREATE TABLE [" & sTable & "] (ID INT NOT NULL, Symbol TEXT(255) NOT NULL, Bins INT NOT NULL"
            For i = 0 To mnNumBoundaries - 1
                sSQL &= ", Bound" & CStr(i) & " FLOAT NOT NULL"
            Next
            sSQL &= ")"
            oConn.ExecuteNonQuery(sSQL)
        End If

    End Sub

    ''' <summary>
    ''' Drops the Grid table when present.
    ''' </summary>
    Private Sub DeleteGridTable(ByVal oConn As VelnoMex.CADOConnection)
        Dim sTable As String
        Dim sSQL As String

        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.GRID_TABLE
        If oConn.TableExists(sTable) Then
            sSQL = "DROP TABLE [" & sTable & "]"
            oConn.ExecuteNonQuery(sSQL)
        End If

    End Sub

    ''' <summary>
    ''' Computes the boundaries of every measurement and the target from the binning settings and,
    ''' for equal-sample binning, from sorted Data values (filtered by sSymbol when given). The
    ''' global grid (empty symbol) becomes mafGrid and is saved. A symbol grid is cached only.
    ''' manBins and mnNumBoundaries are overwritten in both cases.
    ''' </summary>
    Private Sub CreateGrid(ByVal sSymbol As String, ByVal oConn As VelnoMex.CADOConnection)
        Dim i As Integer
        Dim j As Integer
        Dim l As Integer
        Dim afGrid(,) As Single
        Dim anData() As Single
        Dim anDataH() As Single
        Dim anDataL() As Single
        Dim nTotalRecs As Integer
        Dim nDataInc As Integer
        Dim nDataCount As Integer
        Dim asBounds() As String
        Dim bFixed As Boolean
        Dim oVar As modAIUtils.TypeInput
        Dim oBinning As VelnoMex.modAITypes.enuBinningMethod


        mnNumBoundaries = 0

        ' A working buffer of 101 boundaries per row, trimmed to the widest row below.
        ReDim afGrid(mnNumVariables, 100)
        ' Each dimension's bin count is rebuilt from settings on every call.
        ReDim manBins(mnNumVariables)

        For i = 0 To mnNumVariables

            ' Measurements take binning from their own TypeInput; the final row uses mtBinSettings
            ' for the target.
            If i < mnNumVariables Then 'NOT for training variables

                oVar = CType(mcolVariables.Item(i + 1), modAIUtils.TypeInput)

                bFixed = oVar.nType <> VelnoMex.modAITypes.enuAIMeasurementType.enuBinary AndAlso oVar.nType <> VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary
                oBinning = oVar.tBinSettings.nBinningMethod

            Else

                bFixed = True
                oBinning = mtBinSettings.nBinningMethod

            End If

            If bFixed Then

                Select Case oBinning

                    Case VelnoMex.modAITypes.enuBinningMethod.enuEqualSamples

                        If i = mnNumVariables Then
                            manBins(mnNumVariables) = mtBinSettings.nNumBinsSamples
                            ' The target's equal-sample bounds come from both ends: low boundaries
                            ' from sorted lows and high boundaries from sorted highs.
                            nTotalRecs = GetSortedData(anDataH, sSymbol, "High")
                            If nTotalRecs > 0 Then
                                nTotalRecs = GetSortedData(anDataL, sSymbol, "Low")
                                If nTotalRecs > 0 Then
                                    nDataInc = CInt(System.Math.Floor(nTotalRecs / manBins(i)))
                                    ' Fills boundaries in pairs from the outside in. With 100 rows
                                    ' and 5 bins (step 20), bounds are low[20], low[40], high[59],
                                    ' high[79]. With 4 bins (step 25), the pair is low[25] and
                                    ' high[74], and the middle is filled below. With 2 bins the
                                    ' loop is skipped.
                                    For j = 0 To System.Convert.ToInt32(System.Math.Floor(CDec(manBins(i) - 1) / 2)) - 1
                                        afGrid(i, j) = anDataL(nDataInc * (j + 1))
                                        afGrid(i, manBins(i) - j - 2) = anDataH(nTotalRecs - nDataInc * (j + 1) - 1)
                                    Next
                                    ' An even bin count leaves a middle boundary: the average of
                                    ' its neighbours, or with 2 bins (step 50) the average of
                                    ' low[50] and high[49].
                                    If System.Math.IEEERemainder(manBins(i), 2) = 0 Then
                                        If j = 0 Then
                                            afGrid(i, j) = (anDataL(nDataInc) + anDataH(nTotalRecs - nDataInc - 1)) / 2
                                        Else
                                            afGrid(i, j) = (afGrid(i, j - 1) + afGrid(i, j + 1)) / 2
                                        End If
                                    End If
                                End If
                            End If
                        Else

                            manBins(i) = oVar.tBinSettings.nNumBinsSamples

                            ' Measurement values sorted ascending, one per Data row, across all
                            ' symbols or for this symbol only.
                            nTotalRecs = GetSortedData(anData, sSymbol, VARIABLE & CStr(i + 1))

                            If nTotalRecs > 0 Then

                                ' CInt rounds the per-bin step, so 10 rows in 4 bins give a step
                                ' of CInt(2.5) = 2 (rounding half to even).
                                nDataInc = CInt(nTotalRecs / manBins(i))
                                l = 0
                                nDataCount = 0
                                For j = 0 To nTotalRecs - 1
                                    nDataCount += 1
                                    ' With 10 sorted values and 5 bins (step 2), bounds fall at
                                    ' values[1], [3], [5] and [7], and the loop stops once l
                                    ' reaches the bin count.
                                    If nDataCount >= nDataInc Then
                                        If l < manBins(i) - 1 Then afGrid(i, l) = anData(j)

                                        'Make sure that we skip over the same value repeated throughout
                                        'but we want to select the last sample at one bin, and the
                                        'next different sample follows
                                        Do While j < nTotalRecs - 1 AndAlso anData(j + 1) = anData(j)
                                            j += 1
                                        Loop

                                        l += 1

                                        ' The target count is cumulative: (l + 1) × step.
                                        nDataInc = (l + 1) * CInt(nTotalRecs / manBins(i))
                                        If l = manBins(i) Then Exit For
                                    End If
                                Next
                            End If
                        End If

                    Case VelnoMex.modAITypes.enuBinningMethod.enuEqualSize

                        If i = mnNumVariables Then

                            manBins(i) = mtBinSettings.nNumBinsSize
                            ' Evenly spaced boundaries from fMinBin to fMaxBin inclusive. The
                            ' defaults of -2 to 2 with 5 bins give -2, -0.667, 0.667 and 2, and 2
                            ' bins give the single boundary 0.
                            For j = 0 To manBins(i) - 2
                                If manBins(i) = 2 Then
                                    afGrid(i, j) = 0
                                Else
                                    ' Divides by manBins - 2 so the first boundary is fMinBin and
                                    ' the last is fMaxBin.
                                    afGrid(i, j) = CSng(mtBinSettings.fMinBin + (mtBinSettings.fMaxBin - mtBinSettings.fMinBin) * j / (manBins(i) - 2))
                                End If
                            Next

                        Else

                            manBins(i) = oVar.tBinSettings.nNumBinsSize
                            For j = 0 To manBins(i) - 2
                                If manBins(i) = 2 Then
                                    afGrid(i, j) = 0
                                Else
                                    afGrid(i, j) = CSng(oVar.tBinSettings.fMinBin + (oVar.tBinSettings.fMaxBin - oVar.tBinSettings.fMinBin) * j / (manBins(i) - 2))
                                End If
                            Next

                        End If

                    Case VelnoMex.modAITypes.enuBinningMethod.enuCustomBoundaries

                        If i = mnNumVariables Then
                            asBounds = mtBinSettings.sCustomBoundaries.Split(",".ToCharArray)
                        Else
                            asBounds = oVar.tBinSettings.sCustomBoundaries.Split(",".ToCharArray)
                        End If

                        ' Each comma-separated value becomes one boundary, so N values make N + 1
                        ' bins.
                        manBins(i) = asBounds.Length + 1

                        For j = 0 To asBounds.Length - 1
                            afGrid(i, j) = CSng(asBounds(j))
                        Next

                End Select

                mnNumBoundaries = System.Math.Max(mnNumBoundaries, manBins(i) - 1)

            Else

                ' State values 0 and 1 (and 2 for trinary) are stored as the row, which is why
                ' these rows count every state toward the width.
                manBins(i) = 2 'upper bound and lower bound
                afGrid(i, 0) = 0
                afGrid(i, 1) = 1

                If oVar.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then
                    manBins(i) = 3
                    afGrid(i, 2) = 2 'undefined state bound
                End If

                ' Binary and trinary rows need as many columns as states, not states minus one.
                mnNumBoundaries = System.Math.Max(mnNumBoundaries, manBins(i))

            End If

        Next

        ' Trims the buffer to the widest row; shorter rows keep trailing zeros that
        ' DiscretizeSample never reads.
        ReDim Preserve afGrid(mnNumVariables, mnNumBoundaries - 1)

        ' Only the global grid becomes mafGrid and is written to the Grid table.
        If sSymbol.Length = 0 Then
            mafGrid = afGrid
            SaveGrid(sSymbol, oConn)

        Else

            ' The first grid computed for a symbol is kept; later calls do not replace it.
            If Not mcolSymbolGrid.ContainsKey(sSymbol) Then
                mcolSymbolGrid.Add(sSymbol, afGrid)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds a lookup of target-bin coverage from Data rows (all symbols, or one symbol) against
    ''' afGrid. Each row's discretized key selects an entry, and every bin from the row's low bin to
    ''' its high bin is counted. Counts then become percentages of the entry's samples. The global
    ''' lookup is stored and saved. Returns False when the Data table cannot be read, and True
    ''' otherwise, even with no rows.
    ''' </summary>
    Private Function CreateLookup(ByVal oConn As VelnoMex.CADOConnection, ByVal sSymbol As String, ByVal afGrid(,) As Single, ByRef colLookUp As SortedList) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim oData As DataTable
        Dim fHigh As Single
        Dim fLow As Single
        Dim afVariables() As Single
        Dim anClassif() As Integer
        Dim afProbability() As Single
        Dim nHigh As Integer
        Dim nLow As Integer
        Dim oVar As modAIUtils.TypeInput
        Dim onVarType As VelnoMex.modAITypes.enuAIMeasurementType
        Dim oLookUp As TypeScopeLookup
        Dim sBitString As String
        Dim sTablename As String
        Dim sSQL As String
        Dim bSuccess As Boolean
        Dim nTotalBins As Integer

        nTotalBins = manBins(mnNumVariables)

        'Establish actual samples and use the key info to generate the probability lookup

        sTablename = IIf(mbStrategy, msName & "_", "") & CTradeScope.DATA_TABLE
        ' An empty symbol selects all rows, which is the global lookup.
        sSQL = "SELECT * FROM [" & sTablename & "]"
        If sSymbol.Length > 0 Then
            sSQL &= " WHERE Symbol = '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "'"
        End If

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        oConn.Open()

        ' The query runs on a connection opened here.
        bSuccess = oConn.TableExists(sTablename)

        If bSuccess Then
            oData = oConn.GetDataTable(sSQL, sTablename)
        End If

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

        If bSuccess = False Then Return False
        If oData Is Nothing Then Return False

        ' A new list each call, so a symbol lookup never shares entries with the global one.
        colLookUp = New SortedList()

        For i = 0 To oData.Rows.Count - 1
            ReDim afVariables(mnNumVariables - 1)
            ReDim anClassif(mnNumVariables - 1)

            sBitString = ""

            For j = 0 To mnNumVariables - 1

                oVar = CType(mcolVariables.Item(j + 1), modAIUtils.TypeInput)

                onVarType = oVar.nType

                afVariables(j) = CSng(oData.Rows(i).Item(VARIABLE & (j + 1).ToString))

                ' Classification must match GetScopeLookup: raw value for binary or trinary
                ' (missing read as 0), bin index otherwise.
                If onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary OrElse onVarType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then

                    If afVariables(j) = Single.MinValue Then
                        anClassif(j) = 0
                    Else
                        anClassif(j) = CInt(afVariables(j))
                    End If

                Else
                    anClassif(j) = DiscretizeSample(afVariables(j), j, afGrid)
                End If

                sBitString &= anClassif(j).ToString()
                If j < mnNumVariables - 1 Then
                    sBitString &= ";"
                End If

            Next

            fHigh = CSng(oData.Rows(i)("High"))
            fLow = CSng(oData.Rows(i)("Low"))

            ' The target row at index mnNumVariables converts High and Low offsets to bins.
            nHigh = DiscretizeSample(fHigh, mnNumVariables, afGrid)
            nLow = DiscretizeSample(fLow, mnNumVariables, afGrid)

            ' SortedList stores the structure boxed, so the entry is read as a copy, updated and
            ' written back to keep nNumSamples.
            If colLookUp.Contains(sBitString) Then

                oLookUp = colLookUp.Item(sBitString)

                afProbability = oLookUp.afProbability

                'Increment probabilities within the HL range
                For j = nLow To nHigh
                    afProbability(j) += 1
                Next

                oLookUp.afProbability = afProbability
                oLookUp.nNumSamples += 1

                colLookUp.Item(sBitString) = oLookUp

            Else

                ' A fresh probability array per new key, since the constructor's array would be
                ' shared only by reference.
                oLookUp = New TypeScopeLookup(anClassif, nTotalBins)
                oLookUp.sKey = sBitString

                ReDim afProbability(nTotalBins - 1)

                'Increment probabilities within the HL range
                For j = nLow To nHigh
                    afProbability(j) += 1
                Next

                oLookUp.afProbability = afProbability
                oLookUp.nNumSamples = 1

                colLookUp.Add(sBitString, oLookUp)
            End If

        Next

        ' Converts counts to percentages: a key seen 4 times whose bin 3 was covered 3 times gets
        ' 75. The array changes in place and the copy is written back under its key.
        For i = 0 To colLookUp.Values.Count - 1

            oLookUp = colLookUp.Values(i)

            For j = 0 To nTotalBins - 1
                oLookUp.afProbability(j) = oLookUp.afProbability(j) / oLookUp.nNumSamples * 100
            Next

            colLookUp(oLookUp.sKey) = oLookUp

        Next

        ' Only the global lookup replaces mcolGlobalLookup and is written to the Lookup table;
        ' symbol lookups are returned through colLookUp.
        If sSymbol.Length = 0 Then
            mcolGlobalLookup = colLookUp
            SaveLookupToTable()
        End If

        ' True also when the table had no rows, leaving an empty list that callers treat as having
        ' no lookup.
        Return True

    End Function

    ''' <summary>
    ''' Reads one column of the Data table (optionally for one symbol) in ascending order into
    ''' afData and returns the number of values. It returns 0 when no table is read. sVariable is
    ''' used unquoted as the column name in SELECT and ORDER BY.
    ''' </summary>
    Private Function GetSortedData(ByRef afData() As Single, ByVal sSymbol As String, ByVal sVariable As String) As Integer
        Dim oData As DataTable
        Dim i As Integer
        Dim nRecs As Integer
        Dim oConn As VelnoMex.CADOConnection
        Dim bAllSymbols As Boolean
        Dim sSQL As String
        Dim sTable As String

        oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
        bAllSymbols = sSymbol Is Nothing OrElse sSymbol.Length = 0

        oConn.Open()

        sTable = IIf(mbStrategy, msName & "_", "") & CTradeScope.DATA_TABLE
        ' Column names such as High, Low or Variable3 are inserted directly.
        sSQL = "SELECT " & sVariable & " FROM [" & sTable & "]"
        If bAllSymbols = False Then
            sSQL &= " WHERE Symbol = '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "'"
        End If
        sSQL &= " ORDER BY " & sVariable & " ASC"
        oData = oConn.GetDataTable(sSQL, sTable)
        If Not oData Is Nothing Then
            nRecs = oData.Rows.Count
            ReDim afData(nRecs - 1)
            For i = 0 To nRecs - 1
                afData(i) = CSng(oData.Rows(i)(sVariable))
            Next
            oData.Dispose()
            oData = Nothing
        End If

        oConn.Close()
        oConn.Dispose()
        oConn = Nothing

        ' After the loop i equals nRecs, and it stays 0 when no table was read.
        Return i

    End Function

    ''' <summary>
    ''' Returns the key that the Data and Grid tables use for the symbol: the symbol object's
    ''' "Commodity" string for commodity symbols, otherwise oDP.Symbol. Per-symbol lookups and grids
    ''' use this key, so training and analysis must derive it the same way.
    ''' </summary>
    Private Function GetSymbol(ByVal oDP As ZenveLor.INSDP) As String
        Dim oSym As ZenveLor.INSSymbol
        Dim sSym As String

        ' The commodity branch casts to COTDPBase to reach the symbol object and disposes it after
        ' reading.
        If oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeCommodity Then

            oSym = CType(oDP, ZenveLor.COTDPBase).GetSymbolObject

            sSym = oSym.GetString("Commodity")

            oSym.Dispose()

        Else

            sSym = oDP.Symbol

        End If

        Return sSym

    End Function

#End Region

#Region "Properties"

    ''' <summary>
    ''' Setting Path only changes where later calls open the database; nothing is reloaded.
    ''' </summary>
    Public Property Path() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Path = msPath
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msPath = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Name = msName
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msName = Value
        End Set
    End Property

    Public Property Outlook() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Outlook = mnOutlook
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnOutlook = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting Anchor changes how later training rows and results are anchored, while rows already
    ''' trained keep their original reference.
    ''' </summary>
    Public Property Anchor() As CTradeScope.enuScopeAnchor
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Anchor = mnAnchor
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As CTradeScope.enuScopeAnchor)
            mnAnchor = Value
        End Set
    End Property

    Public Property PriceUnit() As ZenveLor.enuPriceUnit
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                PriceUnit = mnPriceUnit
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As ZenveLor.enuPriceUnit)
            mnPriceUnit = Value
        End Set
    End Property

    Public Property ATRPeriod() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ATRPeriod = mnATRPeriod
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnATRPeriod = Value
        End Set
    End Property

    Public Property Template() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Template = msTemplate
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msTemplate = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Description = msDescription
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' The structure is returned by value, so changing the returned copy does not affect the scope;
    ''' assign it back through the setter.
    ''' </summary>
    Public Property BinSettings() As VelnoMex.modAITypes.TypeBinSettings
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                BinSettings = mtBinSettings
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As VelnoMex.modAITypes.TypeBinSettings)
            mtBinSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Set from the UI during BuildScope; it stays set after a run until reset, so a later run
    ''' would stop after the first symbol.
    ''' </summary>
    Public Property StopRun() As Boolean

        Get
            Dim sNativeInfo As String = String.Empty
            Try
                StopRun = mbStopRun
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbStopRun = Value
        End Set

    End Property

    Public Property DateBuilt() As Date

        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DateBuilt = mdDateBuilt
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Date)
            mdDateBuilt = Value
        End Set

    End Property

    ''' <summary>
    ''' Unlike the other setters, this one persists at once to the ini "Enabled" key, which
    ''' LoadINISettings reads back.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Enabled = mbEnabled
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)

            Dim oIni As VelnoMex.CIni

            ' The field changes before the ini write, so a failed write still leaves the new value
            ' in memory.
            mbEnabled = Value
            oIni = New VelnoMex.CIni(msPath, IIf(mbStrategy, msName, "Ini"))
            oIni.SaveData("Settings", "Enabled", mbEnabled)
            oIni.Dispose()

        End Set
    End Property

    ''' <summary>
    ''' Replacing the collection changes mnNumVariables and the column layout only when grids,
    ''' tables or inputs are next rebuilt.
    ''' </summary>
    Public Property Variables() As Collection
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Variables = mcolVariables
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Collection)
            mcolVariables = Value
        End Set
    End Property

#End Region


End Class
