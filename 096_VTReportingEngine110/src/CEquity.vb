' Runs portfolio equity simulations for a list of pluggable simulation methods and keeps their
' results in a results database. Method objects are found by scanning DLLs for subclasses of
' CSimulationMethodBase, and the order of mcolMethods sets the index i used for aoCalc, aoStats
' and maoEquityResults. CalculateEquityCurve works in this order: it makes sure the results table
' exists, clears the chart data and resolves the date range. It then either reuses the previous
' run's orders or builds new orders and dates, simulates, computes statistics, saves them and
' records the settings of the run. LoadEquityResults reads the saved per-method results back,
' SaveEquityParameters writes the settings, and PerformInvestmentMethod sizes the dollar amount of
' a single order.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports dao
Imports ZenveLor
Imports VTDataStoreAPI110
Imports VelnoMex
Imports VTReportingEngine110.CEquityBase
Imports VTReportingEngine110.CEquity
Imports VTReportingEngine110.Optimizations

<Microsoft.VisualBasic.ComClass("7427C552-EECC-4F02-AF14-C6C2B970D669", "AAFCD6F4-DEF6-4915-AA8B-F192339DA795")> _
Partial Public Class CEquity
    Implements IDisposable

#Region "Class Variable Declarations"
    ''' <summary>
    ''' Date arithmetic counts in days, so one second is 1/86400 of a day.
    ''' </summary>
    Private Const DATE_SECOND As Double = 1.1574074074074073E-05 '1 second
    ''' <summary>
    ''' Two dates 0.4 seconds apart differ by about 4.6E-06 days, which is below this tolerance, so
    ''' they count as the same second.
    ''' </summary>
    Private Const DATE_EPSILON As Double = 5.787037037037037E-06 'half of a second; used to find "equal" dates to the second

    Private Const SIMULATION_METHODS_TABLE As String = "Simulation_Methods"
    Private Const SIMULATION_PARAMETERS_TABLE As String = "Simulation_Parameters"
    ''' <summary>
    ''' CalculateEquityCurve creates this table when it is missing, and LoadEquityResults looks up
    ''' one row per method in it through the Simulation_Results_Seek index.
    ''' </summary>
    Private Const SIMULATION_RESULTS_TABLE As String = "Simulation_Results"
    Private Const DETAILS_TABLE As String = "_Details"
    Private Const OPEN_TABLE As String = "_OpenPositions"
    Private Const CHUNK_SIZE As Integer = 16384
    Private Const LOG_INC_SIZE As Integer = 25000

    Private Const ACCOUNT_TITLE As String = "Equity Trades Report"

    ''' <summary>
    ''' Results database that LoadPriorEquityCurve reads and CalculateEquityCurve checks for the
    ''' results table; it is not opened or closed in this code.
    ''' </summary>
    Private moDBResults As Database
    ''' <summary>
    ''' Filled by InitializeMethodsByPath in discovery order; every per-method array in this class
    ''' is sized and indexed to match this list.
    ''' </summary>
    Private mcolMethods As List(Of CSimulationMethodBase)
    Private moSymInTrade As Hashtable

    Private moTrades As SortedList(Of String, CTradeInfo())
    Private moAllTrades As SortedList(Of Integer, CTradeInfo)
    Private mtsOptimize As TraceSwitch

    'Portfolio run variables
    Private maoEquityOrders() As CEquityOrder
    ''' <summary>
    ''' Filled by reference in InitializeOrders next to maoEquityOrders, so both hold the orders of
    ''' the same run.
    ''' </summary>
    Private mcolEquityOrdersBytradeID As SortedList(Of Integer, CEquityOrder())
    ''' <summary>
    ''' CalculateEquityCurve rebuilds this only when ReuseExistingRun returns False and
    ''' InitializeOrders succeeds; otherwise the earlier dates stay in place.
    ''' </summary>
    Private madSimDates() As Date
    ''' <summary>
    ''' ReDim'd to one slot per method at the start of every CalculateEquityCurve call, before the
    ''' reuse decision, and then filled by RunEquitySimulation.
    ''' </summary>
    Private maoEquityResults() As CEquityRunDetails

    'Variables to save info about the last run, for sharing with other reports
    Private mnLastTradeSource As enuSymbolSource

    ''' <summary>
    ''' These last-run fields are written together near the end of CalculateEquityCurve, even when
    ''' bOK is False, but not when the run is canceled inside the simulation block.
    ''' </summary>
    Private mnLastPeriodicity As enuPeriodicity
    Private mnLastCompression As Short
    Private msLastList As String
    Private msLastSymbol As String
    Private msLastStrategy As String
    Private msLastAccount As String
    Private mdLastMinDate As Date
    Private mdLastMaxDate As Date
    Private mbLastReUseIntradayMoney As Boolean

    Private mbAdvisorFilter As Boolean
    Private mfAdvisorFilter As Single
    ''' <summary>
    ''' Holds the optimal f that ReuseExistingRun or InitializeOrders returned for the last run.
    ''' </summary>
    Private mdLastOptimalF As Double
    Private mbLowMemory As Boolean
    ''' <summary>
    ''' Set on each CalculateEquityCurve call from its oDPManager argument.
    ''' </summary>
    Private moDPManager As IOTDPMgr

    'New data provider cache
    Private mcolDPs As SortedList(Of String, CNSDPBase)
#End Region 'Class Variable Declarations


#Region "Public Methods"

#Region "Destructor"
    ''' <summary>
    ''' Empties the trade collections and the data-provider cache; Erase sets each array to Nothing
    ''' instead of leaving an empty array.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sErrNativeStackInfo As String = String.Empty

        Try
            moSymInTrade.Clear()
            moTrades.Clear()
            moAllTrades.Clear()

            Erase maoEquityOrders
            Erase madSimDates
            Erase maoEquityResults

            mcolDPs.Clear()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
        End Try
    End Sub
#End Region 'Destructor

#Region "Properties"
    ''' <summary>
    ''' Returns the live list and not a copy, so a caller that adds or removes methods changes the
    ''' indices of every per-method array.
    ''' </summary>
    Public ReadOnly Property SimulationMethods() As List(Of CSimulationMethodBase)
        Get
            Dim sErrNativeStackInfo As String = String.Empty

            Try
                SimulationMethods = mcolMethods
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
            End Try
        End Get
    End Property
#End Region 'Properties

#Region "Methods"
    ''' <summary>
    ''' sDir is joined directly to the file names, so it must end with a path separator; sFile is a
    ''' Dir wildcard pattern.
    ''' </summary>
    Private Sub InitializeMethodsByDirectory(ByVal sDir As String, ByVal sFile As String)
        Dim sAnyFile As String
        Dim sExt As String

        If Directory.Exists(sDir) = False Then Exit Sub

        'Run through all .dll files in the Component directory and add the
        'CSimulationMethodBase classes to the methods collection.
        sAnyFile = Dir(sDir & sFile)
        ' Dir returns an empty string once no more files match, which ends the loop.
        Do While Len(sAnyFile) > 0
            sExt = Path.GetExtension(sAnyFile)
            ' The extension check ignores case and skips interop assemblies, so "Methods.DLL" is
            ' scanned but "Interop.Foo.dll" is not.
            If (StrComp(sExt, ".DLL", CompareMethod.Text) = 0) AndAlso _
               (sAnyFile.ToUpper.StartsWith("Interop.".ToUpper) = False) Then
                'it is a component (dll) in the setting path...check it for CSimulationMethodBase classes
                InitializeMethodsByPath(sDir & sAnyFile)
            End If
            ' Calling Dir with no arguments continues the enumeration that the first Dir call
            ' started.
            sAnyFile = Dir()
        Loop

    End Sub
    Private Sub InitializeMethodsByPath(ByVal sPath As String)
        Dim oSimulationMethod As CSimulationMethodBase
        Dim lObjs_Found As Boolean
        Dim asObjIDs() As String = Nothing
        Dim i As Integer
        Dim nNumProcs As Short

        ' Fills asObjIDs with the IDs of the types in the assembly that derive from
        ' CSimulationMethodBase, and nNumProcs with how many there are.
        lObjs_Found = GetObjectsByBaseTypeNET(sPath, GetType(CSimulationMethodBase), asObjIDs, nNumProcs)

        If lObjs_Found Then
            'For each such object found, create it and add it to the methods collection
            For i = 0 To nNumProcs - 1
                ' With Option Strict the CType throws if the created object is not a
                ' CSimulationMethodBase; this method has no handler, so the exception goes to its
                ' caller.
                oSimulationMethod = CType(CreateDotNetObject(asObjIDs(i), sPath, False), CSimulationMethodBase)

                ' The order of appending fixes each method's index in every later results array.
                mcolMethods.Add(oSimulationMethod)
            Next i 'Next procedure
        End If
    End Sub
    ''' <summary>
    ''' Given arrays for both types of equity results (Buy&amp;Hold and Fixed Trades), which are previously setup by the user, 
    ''' fill in both sets of arrays with data if there was a previous equity curve run.
    ''' </summary>
    ''' <param name="fBTEquity">Buy&amp;Hold equity</param>
    ''' <param name="fFTEquity"> Fixed Trades equity</param>
    ''' <param name="anBTNumOpenPositions">Buy&amp;Hold number of open positions</param>
    ''' <param name="adBTDate">Buy&amp;Hold run dates</param>
    ''' <param name="anFTNumOpenPositions">Fixed Trades number of open positions</param>
    ''' <param name="adFTDate">Fixed Trades run dates</param>
    Public Sub CalculateEquityLine(ByRef fBTEquity As Single, ByRef fFTEquity As Single, ByRef anBTNumOpenPositions() As Integer, ByRef adBTDate() As Date, ByRef anFTNumOpenPositions() As Integer, ByRef adFTDate() As Date)
        Dim sErrNativeStackInfo As String = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
        End Try
    End Sub
    ''' <summary>Tries to load an existing equity curve run from the results database.  If no previous run is found, returns false.</summary>
    ''' <param name="aoCalc">Array of calculation objects used in the background run.  This will be changed.</param>
    ''' <returns>True if an old run was found</returns>
    ''' <remarks>Only one set of data returned, whether it be Fixed trades or Buy&amp;Hold</remarks>
    Public Function LoadPriorEquityCurve(ByVal aoCalc() As CCalculationsBase, ByRef aoStats() As CEquityStatistics) As Boolean
        ' On a caught exception the function returns its default value, False.
        Dim sErrNativeStackInfo As String = String.Empty

        Try
            Dim i As Integer
            Dim aoEquityResults() As CEquityRunDetails = Nothing

            ' Reads the results from moDBResults and ReDims aoStats by reference to one entry per
            ' method; the count returned is the number of methods, not the number of stored runs.
            Dim nResults As Integer = LoadEquityResults(moDBResults, mcolMethods, aoEquityResults, aoStats)

            If nResults > 0 Then
                'Get the data from the correct array for the desired run
                For i = 0 To nResults - 1
                    ' Only runs that have equity data are copied, so a method with no saved row
                    ' leaves its aoCalc entry as ClearEquityResults or an earlier call left it.
                    If (aoEquityResults(i) IsNot Nothing AndAlso Not aoEquityResults(i).afEquity Is Nothing AndAlso aoEquityResults(i).afEquity.Length > 0) Then
                        'this batch is a valid, populated run; use it to populate the libary/calculation objects
                        Call aoCalc(i).SetArrayDateData(0, (aoEquityResults(i).adSimDates))
                        Call aoCalc(i).SetArraySingleData(1, (aoEquityResults(i).afEquity))
                        Call aoCalc(i).SetArraySingleData(2, (aoEquityResults(i).afPercentInvested))
                        ' Flag slot 1 carries whether the run met its constraints.
                        aoCalc(i).BooleanValue(1) = aoEquityResults(i).bConstraintsMet

                        'Populate the stats structures
                        CalculateReturn(aoEquityResults(i), aoStats(i))
                    End If
                Next

                LoadPriorEquityCurve = (nResults > 0)
            Else
                LoadPriorEquityCurve = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
        End Try
    End Function
    ''' <summary>This function is the main entrance to the CEquity machine for the portfolio simulations. It will update the needed criteria symbol bar and dividend arrays, initialize simulation orders, and run all associated methods.</summary>
    Public Function CalculateEquityCurve(ByVal oParameters As CEquityParameters, _
                                         ByVal oDPManager As IOTDPMgr, _
                                         ByVal oTradePeriod As INSTradePeriodPC, _
                                         ByVal oSignalWatch As IOTSignalWatch, _
                                         ByVal aoCalc() As CCalculationsBase, _
                                         ByVal delUpdateChart As DelegateUpdateChart, _
                                         ByRef aoStats() As CEquityStatistics, _
                                         ByVal bDebug As Boolean) As Boolean
        Dim bOK As Boolean
        Dim sErrNativeStackInfo As String = String.Empty
        Dim dEndDate As Date
        Dim dStartDate As Date
        Dim dMaxDate As Date
        Dim dMinDate As Date
        Dim dOptimalF As Double
        Dim i As Integer
        Dim oDS As DataSet

        Try
            ' Kept so that other members can use the same data-provider manager after this call.
            moDPManager = oDPManager

            'Make sure we have a valid DB
            If DAOTableExists(moDBResults, SIMULATION_RESULTS_TABLE) = False Then
                Call CreateSimulationResultsTable()
            End If

            'Clear the crit bars for each symbol
            ClearEquityResults(aoCalc)

            'Determine the date range we need to run...
            Select Case oParameters.nTestPeriod
                Case enuSimulationPeriod.enuBackTest
                    dStartDate = oParameters.dBTStartDate
                    dEndDate = oParameters.dBTEndDate

                Case enuSimulationPeriod.enuForwardTest
                    ' A forward test begins where the back test ends.
                    dStartDate = oParameters.dBTEndDate
                    dEndDate = oParameters.dFTEndDate

                Case enuSimulationPeriod.enuBoth
                    dStartDate = oParameters.dBTStartDate
                    dEndDate = oParameters.dFTEndDate

                Case enuSimulationPeriod.enuDateRange
                    dStartDate = oParameters.dStartDate
                    dEndDate = oParameters.dEndDate
            End Select 'Determine the begin and end date for the optimization

            ' Any date the trade period rejects is replaced by its bound. For example, a start
            ' date earlier than the data becomes dMinDate.
            oTradePeriod.GetDateBounds(dMinDate, dMaxDate)
            If (oTradePeriod.IsValidDate(dStartDate) = False) Then dStartDate = dMinDate
            If (oTradePeriod.IsValidDate(dEndDate) = False) Then dEndDate = dMaxDate

            ' Sized to the method count; with no methods, ReDim(-1) gives an empty array.
            ReDim aoStats(mcolMethods.Count - 1)
            ReDim maoEquityResults(mcolMethods.Count - 1)

            ' Decides whether the orders of the previous run can be used again; it also returns
            ' the optimal f by reference.
            bOK = ReuseExistingRun(oParameters, dStartDate, dEndDate, dOptimalF)
            If (bOK = False) Then
                'Get all the trades for all of the methods in the equity run.  We could rerun all of the signals to extract the trades, or we
                'could pull from the appropriate periodicity & compression trade database.  We calculate the necessary criteria trades with the
                'buy/short signals for all symbols across all portfolios.
                bOK = InitializeOrders(oSignalWatch, oParameters, dStartDate, dEndDate, maoEquityOrders, mcolEquityOrdersBytradeID, dOptimalF)
                ' Simulation dates are created only when the orders were built, since bOK gates
                ' the simulation below.
                If bOK Then madSimDates = CreateDates(dStartDate, _
                                                      dEndDate, _
                                                      oTradePeriod)
            ElseIf (oParameters.nTradeSource = enuSymbolSource.enuSymbolList) Then
                ' Orders that are reused from a symbol list are sorted again with the current
                ' atSortOrder and bReuseIntradayMoney, so a reused run follows those settings.
                Call SortEquityOrders(maoEquityOrders, oParameters.atSortOrder, oParameters.bReuseIntradayMoney)
            End If

            'Check for the new data type structured orders for processing
            If bOK Then

                ' Fills maoEquityResults with one run per method, walking madSimDates across all
                ' orders.
                Call RunEquitySimulation(oDPManager, _
                                         oSignalWatch, _
                                         mcolDPs, _
                                         maoEquityOrders, _
                                         oParameters, _
                                         madSimDates, _
                                         dOptimalF, _
                                         aoCalc, _
                                         maoEquityResults)

                ' A cancel returns False here before the last-run fields are updated, so they
                ' still describe the previous run.
                If goProcess.ProcessIsCanceled Then
                    goProcess.ProcessMajor = TL("Run portfolio simulation canceled.")
                    CalculateEquityCurve = False

                    Exit Function
                End If

                '9.Calculate the summary statistics
                goProcess.ProcessMajor = TL("Calculating Statistics.")

                ' Each stats object starts with the optimized parameters of its run; this requires
                ' RunEquitySimulation to have filled every slot of maoEquityResults.
                For i = 0 To mcolMethods.Count - 1
                    aoStats(i) = New CEquityStatistics
                    aoStats(i).tOptimizedParams.CopyFrom(maoEquityResults(i).tOptimizedParams)
                Next

                ' The debug export writes EquityTrades.xml into the application folder and
                ' overwrites any earlier file.
                If bDebug Then
                    goProcess.ProcessMajor = TL("Exporting XML Trade Data.")
                    oDS = CreateTempDataSet(maoEquityResults)
                    oDS.WriteXml(AppPath() & "\EquityTrades.xml")
                    goProcess.ProcessMajor = TL("Done.")
                End If

                ' Adds the remaining summary figures to the stats objects that were seeded above.
                Call CalculateStats(maoEquityResults, oParameters, aoStats)

                goProcess.ProcessMajor = TL("Calculating Statistics Done.")

                '10.Save the trades and summary statistics
                goProcess.ProcessMajor = TL("Saving Statistics.")
                ' Stores each run and its stats so that LoadEquityResults can read them back
                ' later.
                Call SaveEquityResults(maoEquityResults, aoStats)
                goProcess.ProcessMajor = TL("Saving Statistics Done.")
            End If

            'Save the needed data about the last simulation run
            mnLastTradeSource = oParameters.nTradeSource
            ' These values are recorded even when bOK is False, so they reflect the last attempted
            ' run.
            msLastStrategy = oParameters.sStrategy
            mnLastPeriodicity = oParameters.nPeriodicity
            mnLastCompression = oParameters.nCompression
            msLastSymbol = oParameters.sSymbol
            msLastAccount = oParameters.sAccount
            msLastList = oParameters.sList

            mdLastMinDate = dStartDate
            mdLastMaxDate = dEndDate
            mbAdvisorFilter = oParameters.bAdvisorFilter
            mfAdvisorFilter = oParameters.fAdvisorFilter
            mdLastOptimalF = dOptimalF
            mbLastReUseIntradayMoney = oParameters.bReuseIntradayMoney

            ' A second cancel check covers a cancel that happens when no simulation ran.
            If goProcess.ProcessIsCanceled Then
                goProcess.ProcessMajor = TL("Run portfolio simulation canceled.")
                CalculateEquityCurve = False

                Exit Function
            End If

            goProcess.ProcessMajor = TL("Done.")
            ' The function returns the result of order creation or reuse; a caught exception
            ' instead gives the default value, False.
            CalculateEquityCurve = bOK
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Opens &lt;AppPath&gt;\Results\&lt;sProfile&gt;.otr; when the file does not exist the
    ''' function exits and returns 0.
    ''' </summary>
    Public Function LoadEquityResults(ByVal sProfile As String, _
                                      ByVal colMethods As List(Of CSimulationMethodBase), _
                                      ByRef aoEquityResults() As CEquityRunDetails, _
                                      ByRef aoEquityStats() As CEquityStatistics) As Integer
        Dim sErrNativeStackInfo As String = String.Empty

        Try
            Dim nCount As Integer
            Dim oDB As Database
            Dim sFile As String

            sFile = AppPath() & "\Results\" & sProfile & ".otr"
            If FileExists(sFile) = False Then Exit Function

            'I need a database....
            oDB = (CType(modUtility.goDBEngine, _DBEngine)).OpenDatabase(sFile, False, False)

            ' The overload below does the reading; it catches its own filtered exceptions, so
            ' Close normally runs.
            nCount = LoadEquityResults(oDB, colMethods, aoEquityResults, aoEquityStats)

            oDB.Close()
            LoadEquityResults = nCount
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
        End Try
    End Function
    ''' <summary>Given a DAO database from the OTResult file, loads the results into the input arrays</summary>
    ''' <returns>Integer</returns>
    Public Function LoadEquityResults(ByVal oResultsDB As Database, _
                                      ByVal colMethods As List(Of CSimulationMethodBase), _
                                      ByRef aoEquityResults() As CEquityRunDetails, _
                                      ByRef aoEquityStats() As CEquityStatistics) As Integer
        Dim sErrNativeStackInfo As String = String.Empty

        Try
            If Not colMethods Is Nothing AndAlso Not oResultsDB Is Nothing Then
                If DAOTableExists(oResultsDB, SIMULATION_RESULTS_TABLE) Then
                    'Now grab the summary objectives
                    ReDim aoEquityResults(colMethods.Count - 1)
                    ReDim aoEquityStats(colMethods.Count - 1)
                    Dim i As Integer
                    Dim oMethod As CSimulationMethodBase
                    Dim oReader As BinaryReader = Nothing
                    Dim oRS As Recordset = oResultsDB.OpenRecordset(SIMULATION_RESULTS_TABLE, RecordsetTypeEnum.dbOpenTable)
                    Try
                    ' Seek needs this index to be set on the table-type recordset before it is
                    ' called.
                    oRS.Index = "Simulation_Results_Seek"

                    For i = 0 To colMethods.Count - 1
                        oMethod = colMethods(i)
                        aoEquityResults(i) = New CEquityRunDetails
                        aoEquityStats(i) = New CEquityStatistics
                        ' The stored row key is the method's name, so each method must also be a
                        ' CPlottableBase; a method without a row keeps default objects.
                        oRS.Seek("=", CType(oMethod, CPlottableBase).Name)
                        If oRS.NoMatch = False Then
                            ' ReadBinaryData can return Nothing, for example for an empty field,
                            ' in which case that part stays at its default.
                            oReader = ReadBinaryData(oRS.Fields("EquityResult"))
                            If Not oReader Is Nothing Then
                                ' Each reader is closed as soon as its blob has been read, so at
                                ' most one is open at a time.
                                aoEquityResults(i).FromBinary(oReader)
                                oReader.Close()
                            End If
                            oReader = ReadBinaryData(oRS.Fields("Stats"))
                            If Not oReader Is Nothing Then
                                aoEquityStats(i).FromBinary(oReader)
                                oReader.Close()
                            End If
                        End If
                    Next i
                    Finally
                        ' Closes a reader that an exception left open in the middle of the loop;
                        ' closing an already closed BinaryReader does no harm.
                        If oReader IsNot Nothing Then oReader.Close()
                        oRS.Close()
                    End Try
                    ' Counts methods, not rows found, which is why callers check each result for
                    ' data.
                    LoadEquityResults = colMethods.Count
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
        End Try
    End Function
    ''' <summary>This function saves a CEquityParameters to an .INI file.</summary>
    Public Sub SaveEquityParameters(ByVal oIni As VelnoMex.CIni, _
                                    ByVal sSection As String, _
                                    ByVal oEquityParameters As CEquityParameters, _
                                    ByVal dtSimulationParameters As DataTable)
        ' SaveData is keyed by the parameter names, so a reader of these settings must use the
        ' same keys.
        Dim sErrNativeStackInfo As String = String.Empty

        Try
            Dim oConnection As VelnoMex.CADOConnection
            Dim oParameters As CEquityParameters
            Dim i As Integer

            ' The connection points at the INI's DatabasePath. It is always created, but it is
            ' opened only when a parameters table is given.
            oConnection = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";" & _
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
                                          "Data Source=" & oIni.DatabasePath)

            oParameters = oEquityParameters

            Call oIni.SaveData(sSection, "dblStartingBalance", oParameters.dblStartingBalance)
            Call oIni.SaveData(sSection, "nLeverage", oParameters.nLeverage)
            Call oIni.SaveData(sSection, "bAdvisorFilter", oParameters.bAdvisorFilter)
            Call oIni.SaveData(sSection, "fAdvisorFilter", oParameters.fAdvisorFilter)

            ' Enums are stored as their Integer values, so renumbering an enum changes the meaning
            ' of saved files.
            Call oIni.SaveData(sSection, "nTestPeriod", CInt(oParameters.nTestPeriod))
            Call oIni.SaveData(sSection, "dStartDate", oParameters.dStartDate)
            Call oIni.SaveData(sSection, "dEndDate", oParameters.dEndDate)
            Call oIni.SaveData(sSection, "nTradeSource", CInt(oParameters.nTradeSource))
            Call oIni.SaveData(sSection, "sList", oParameters.sList)
            Call oIni.SaveData(sSection, "sStrategy", oParameters.sStrategy)
            Call oIni.SaveData(sSection, "sAccount", oParameters.sAccount)
            Call oIni.SaveData(sSection, "sSymbol", oParameters.sSymbol)
            Call oIni.SaveData(sSection, "nPeriodicity", CInt(oParameters.nPeriodicity))
            Call oIni.SaveData(sSection, "nCompression", CInt(oParameters.nCompression))
            Call oIni.SaveData(sSection, "bWorstDrawdown", oParameters.bWorstDrawdown)
            Call oIni.SaveData(sSection, "fWorstDrawdown", oParameters.fWorstDrawdown)
            Call oIni.SaveData(sSection, "bWorstTrade", oParameters.bWorstTrade)
            Call oIni.SaveData(sSection, "fWorstTrade", oParameters.fWorstTrade)
            Call oIni.SaveData(sSection, "bProfitFactor", oParameters.bProfitFactor)
            Call oIni.SaveData(sSection, "fProfitFactor", oParameters.fProfitFactor)
            Call oIni.SaveData(sSection, "bReturnDrawdownRatio", oParameters.bReturnDrawdownRatio)
            Call oIni.SaveData(sSection, "fReturnDrawdownRatio", oParameters.fReturnDrawdownRatio)
            Call oIni.SaveData(sSection, "nAllocationMode", CInt(oParameters.nAllocationMode))
            Call oIni.SaveData(sSection, "bMinPercent", oParameters.bMinPercent)
            Call oIni.SaveData(sSection, "bMaxPercent", oParameters.bMaxPercent)
            Call oIni.SaveData(sSection, "fMinPercent", oParameters.fMinPercent)
            Call oIni.SaveData(sSection, "fMaxPercent", oParameters.fMaxPercent)
            Call oIni.SaveData(sSection, "bMinShares", oParameters.bMinShares)
            Call oIni.SaveData(sSection, "nMinShares", oParameters.nMinShares)
            Call oIni.SaveData(sSection, "bMaxShares", oParameters.bMaxShares)
            Call oIni.SaveData(sSection, "nMaxShares", oParameters.nMaxShares)
            Call oIni.SaveData(sSection, "bMinAmount", oParameters.bMinAmount)
            Call oIni.SaveData(sSection, "dblMinAmount", oParameters.dblMinAmount)
            Call oIni.SaveData(sSection, "bMaxAmount", oParameters.bMaxAmount)
            Call oIni.SaveData(sSection, "dblMaxAmount", oParameters.dblMaxAmount)
            Call oIni.SaveData(sSection, "bTradeinIncrementsOf", oParameters.bTradeinIncrementsOf)
            Call oIni.SaveData(sSection, "nTradeinIncrementsOf", oParameters.nTradeinIncrementsOf)
            Call oIni.SaveData(sSection, "bReuseIntradayMoney", oParameters.bReuseIntradayMoney)

            ' Exactly five sort keys are written, so atSortOrder must have at least five entries.
            For i = 0 To 4
                Call oIni.SaveData(sSection, "nTradeSortField_" & CStr(i), CInt(oParameters.atSortOrder(i).nField))
                Call oIni.SaveData(sSection, "bTradeSortFieldASC_" & CStr(i), oParameters.atSortOrder(i).bAscending)
            Next

            ' Commission settings for every instrument type are written with the same flat key
            ' scheme.
            With oParameters.oCommissions
                Call oIni.SaveData(sSection, "dCommissionStocks", .CommissionStocks)
                Call oIni.SaveData(sSection, "nCommissionTypeStocks", CInt(.CommissionTypeStocks))
                Call oIni.SaveData(sSection, "nCommissionReferenceStocks", CInt(.CommissionReferenceStocks))

                Call oIni.SaveData(sSection, "bMaxCommissionEnabled", .MaxCommissionEnabled)
                Call oIni.SaveData(sSection, "dMaxCommission", .MaxCommission)
                Call oIni.SaveData(sSection, "nMaxCommissionType", CInt(.MaxCommissionType))
                Call oIni.SaveData(sSection, "bMinCommissionEnabled", .MinCommissionEnabled)
                Call oIni.SaveData(sSection, "dMinCommission", .MinCommission)
                Call oIni.SaveData(sSection, "bIncrementalCommissionEnabled", .IncrementalCommissionEnabled)
                Call oIni.SaveData(sSection, "dIncrementalCommission", .IncrementalCommission)
                Call oIni.SaveData(sSection, "nIncrementalCommissionType", CInt(.IncrementalCommissionType))
                Call oIni.SaveData(sSection, "nIncrementalCommissionLimit", .IncrementalCommissionLimit)
                Call oIni.SaveData(sSection, "dCommissionFunds", .CommissionFunds)
                Call oIni.SaveData(sSection, "nCommissionTypeFunds", CInt(.CommissionTypeFunds))
                Call oIni.SaveData(sSection, "dCommissionOptionsPerContract", .CommissionOptionsPerContract)
                Call oIni.SaveData(sSection, "nCommissionOptionsPerTrade", .CommissionOptionsPerTrade)
                Call oIni.SaveData(sSection, "dCommissionFutures", .CommissionFutures)
                Call oIni.SaveData(sSection, "nCommissionTypeFutures", CInt(.CommissionTypeFutures))
                Call oIni.SaveData(sSection, "nCommissionReferenceFutures", CInt(.CommissionReferenceFutures))
            End With

            ' Clears only this local reference; the caller's parameters object is not changed.
            oParameters = Nothing

            'save the simulation parameters to the DB
            Try
                ' The table is written only when one is supplied, so the open connection is
                ' limited to that case.
                If dtSimulationParameters IsNot Nothing Then
                    Call oConnection.Open()
                    Call SaveSimulationParameters(oConnection, dtSimulationParameters)
                    Call oConnection.Close()
                End If
            Finally
                ' The Finally block disposes the connection even if the open or the save throws.
                Call oConnection.Dispose()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
        End Try
    End Sub
    ''' <summary>
    ''' Sizes one order in dollars: the method's proposed amount is capped by buying power and the
    ''' maximum, rounded to whole shares or lots, and then dropped if it falls below the minimum. A
    ''' caught exception returns 0.
    ''' </summary>
    Public Function PerformInvestmentMethod(ByVal oSimulation As CSimulationMethodBase, _
                                            ByVal oDP As CNSDPBase, _
                                            ByVal oParameters As CEquityParameters, _
                                            ByVal oEquityDetails As CEquityRunDetails, _
                                            ByVal oEquityOrder As CEquityOrder, _
                                            ByVal aoEquityOrder() As CEquityOrder, _
                                            ByVal aoAllEquityOrder() As CEquityOrder) As Double
        Dim sErrNativeStackInfo As String = String.Empty

        Try
            Dim dCurrentBP As Double
            Dim dInvestment As Double

            'Store the total dollars available for trading for updating
            'the total investment available when this order is closed. The
            'percentage multiplier is to handle futures leverage issues.
            Dim dMargin As Double = CTradeStats.Margin(aoEquityOrder, 1.0!)

            ' The limits are computed from current equity, so they change as the run's equity
            ' changes.
            Dim dMaxInvestment As Double = DetermineMaxInvestment(oParameters, dMargin, oEquityDetails.dCurrentEquity)
            Dim dMinInvestment As Double = DetermineMinInvestment(oParameters, dMargin, oEquityDetails.dCurrentEquity)
            ' The simulation method proposes an amount in its own position unit, which can be
            ' dollars or shares.
            dInvestment = oSimulation.CalculateInvestment(oDP, oParameters, oEquityDetails, aoEquityOrder, dMargin, aoAllEquityOrder)
            'convert to dollars for non-pct simulations
            If oSimulation.PositionUnit = enuPositionUnit.enuShares Then dInvestment *= dMargin   'dollar investments are not multiplied by margin

            ' Buying power is scaled by the ratio of margin at leverage 1 to margin at nLeverage.
            ' For example, margins of 50 and 25 turn a buying power of 10,000 into 20,000.
            dCurrentBP = oEquityDetails.dCurrentBP * CTradeStats.Margin(aoEquityOrder, 1.0!) / CTradeStats.Margin(aoEquityOrder, CSng(oParameters.nLeverage))

            ' The order can never use more than the scaled buying power.
            If (dInvestment > dCurrentBP) Then
                dInvestment = dCurrentBP
            End If

            'Apply the max constraint
            If (dMaxInvestment > 0#) AndAlso (dInvestment > dMaxInvestment) Then
                dInvestment = dMaxInvestment
            End If

            'Enforce the share rule
            Dim dOrderShares As Double
            ' For example, 10,500 dollars at a margin of 50 is 210 shares; with increments of 100,
            ' Fix(2.1)*100 gives 200 shares, which is 10,000 dollars.
            If (oParameters.bTradeinIncrementsOf = True) Then
                dOrderShares = dInvestment / dMargin
                ' A zero margin gives NaN or Infinity here, which is reset to zero shares.
                If (Double.IsNaN(dOrderShares) = True) OrElse _
                   (Double.IsInfinity(dOrderShares) = True) Then
                    dOrderShares = 0#
                End If
                ' An increment of zero or less cancels the order, because the share count becomes
                ' 0.
                If (oParameters.nTradeinIncrementsOf > 0) Then
                    dOrderShares = Fix(dOrderShares / oParameters.nTradeinIncrementsOf) * oParameters.nTradeinIncrementsOf
                Else
                    dOrderShares = 0#
                End If
            Else
                ' Without increments the share count is truncated toward zero, so 10,500/50 = 210
                ' shares, while 10,490/50 = 209.8 becomes 209.
                dOrderShares = Fix(dInvestment / dMargin)
            End If

            If (oEquityOrder.nSymbolType = enuSymbolType.enuSymbolTypeOption) Then
                'Options are always in 100 shares lots so shares will have to be adjusted accordingly
                dOrderShares = Fix(dOrderShares / 100)
            End If
            ' The dollar amount is recomputed from the rounded count, so it is never more than the
            ' capped amount.
            dInvestment = dOrderShares * dMargin
            'Adjusted required dollars to qualify

            'Enforce the min constraint
            If (dMinInvestment > 0#) AndAlso (dInvestment < dMinInvestment) Then
                'Cancel the order
                dInvestment = 0#
            End If

            If (dInvestment > 0#) Then
                If (oParameters.bMinShares = True) Or (oParameters.bMaxShares = True) Or _
                   (oParameters.bTradeinIncrementsOf = True) Then
                    dOrderShares = dInvestment / dMargin
                End If
            End If

            ' Returns dollars, and 0 when the order is canceled.
            Return dInvestment
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErrNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrNativeStackInfo, False)
        End Try
    End Function

#End Region 'Methods

#End Region 'Public Methods

End Class
