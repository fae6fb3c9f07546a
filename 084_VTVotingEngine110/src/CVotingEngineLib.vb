' Acts as the COM-visible entry point of the voting engine: it wires error handling across the
' stops, systems, indicators, data store, base, language, solver and utility libraries, loads the
' plug-in catalogs, and creates indicators, systems, stops, filters, measurements and strategy
' blocks from ProgIDs or class names. Start-up runs in order: InitError, Initialize for the
' licence object, InitVotingEngine, which queues catalog loading on a thread-pool thread, and
' WaitInitVotingEngine, which blocks until that thread sets mbInitialized, then compiles and adds
' VBA scripts and checks the loaded plug-in paths. The creation functions read the shared gcol*
' name, path and object lists filled during loading and refreshed by the VBA script notifications.
' Most members run their body inside a Try whose Catch filter calls FilterNativeException; an
' exception the filter accepts is logged with managed and native detail, while one it rejects
' propagates to the caller.
Option Strict On
Option Explicit On
Imports ZenveLor
Imports ZenveLor.modMain
Imports VelnoMex
Imports VelnoMex.modUtility
Imports ZenveLor.modOTError
Imports VelnoMex.CException
Imports VelnoMex.CPlottableUtil
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modTypeLibUtils
Imports VTDataStoreAPI110.modDataStore
Imports QuareRo.modSystems
Imports VTStops110.modStops
Imports VTIndi110.modIndicators
Imports VTLanguage110.modErrorLanguage
Imports VTGeneticAlgorithmSolver110.modGeneticAlgorithmSolver
Imports VTNeuralNetworkSolver110.modNeuralNetworkSolver
Imports VTVBA110.modVBA
Imports VTVBA110.modScriptFileFolders
Imports VTVBA110.modSDKWrapper
Imports VTVBA110
Imports ZenveLor.modPerformance
Imports System.Runtime.Remoting
Imports System.Runtime.InteropServices.Marshal
Imports VTDataStoreAPI110
Imports VTDataStoreAPI110.modLocalCache
Imports VTVotingEngine110.modSDK
Imports System.Threading
Imports VTDataStoreAPI110.modPaths
Imports VelnoMex.modAppUtils
Imports Microsoft.VisualBasic
Imports System.Windows.Forms
Imports VTVBA110.modVBAExtensibility

''' <summary>
''' The ComClass attribute publishes the public members to COM under the fixed class and interface
''' identifiers given; COM clients bind to those identifiers, so they must stay unchanged for
''' existing registrations to keep working.
''' </summary>
<ComClass("58D0E047-CC72-4139-960F-462888BD294F", "6916840E-D750-465B-A71A-14A9B48C5065")>
Public Class CVotingEngineLib
    Implements System.IDisposable, IOTVBAScriptNotify, IVotingEngineLib

#Region "Member Variables"
    ''' <summary>
    ''' Filled by the Initialize* calls in InitVotingEngineDoIt on the pool thread and read by
    ''' ValidatePlugins; keys are path strings and values are integer types, of which only type 0 is
    ''' inspected. InitVotingEngine creates it anew before queuing the pool work.
    ''' </summary>
    Private mcolPaths As SortedList
    ''' <summary>
    ''' Set to True as the last step of InitVotingEngineDoIt; WaitInitVotingEngine polls it, and it
    ''' is the only signal passed from the loading thread to the waiting caller.
    ''' </summary>
    Private mbInitialized As Boolean
    ''' <summary>
    ''' Holds the log file name given to InitError; SetLogFileName receives the same value earlier
    ''' in that method.
    ''' </summary>
    Private msLogFileName As String

    ''' <summary>
    ''' These library objects are created when the class is constructed; InitError creates the
    ''' stops, systems, indicators, data store and base libraries again, so calls made before
    ''' InitError reach the first instances. moLanguageLib is not recreated there.
    ''' </summary>
    Private moStopsLib As New VTStops110.CStopsLib
    Private moSystemsLib As New QuareRo.CSystemsLib
    Private moIndicatorsLib As New VTIndi110.CNSIndicatorMain
    Private moDataStoreLib As New VTDataStoreAPI110.CDataStoreLib
    Private moBaseLib As New ZenveLor.CBaseLib
    Private moLanguageLib As New VTLanguage110.CLanguageLib

    ''' <summary>
    ''' Identifier assigned by the script notifier through VBAScriptNotifyUniqueID and handed back
    ''' unchanged by the getter; it starts at 0.
    ''' </summary>
    Private mnVBAScriptUniqueID As Integer = 0

    ''' <summary>
    ''' Shared by every instance: caches one CBlockScoring per "strategy name;period" key, created
    ''' lazily in LoadPlottableStrategyBlock, so all NN score indicators with the same key share one
    ''' strategy block object.
    ''' </summary>
    Private Shared gLogicTypeNN As SortedList(Of String, CStrategyBlockBase)
#End Region

    ''' <summary>
    ''' Remoting channel opened by InitializeRemoteChannel and released through
    ''' TerminateRemoteChannel when the object is disposed.
    ''' </summary>
    Private moChannel As System.Runtime.Remoting.Channels.Tcp.TcpChannel

    ''' <summary>
    ''' Opens the TCP remoting channel through CRemoting and keeps it in moChannel so Dispose can
    ''' close it; the Full type filter level lets the remoting formatter deserialize any
    ''' serializable type.
    ''' </summary>
    Public Sub InitializeRemoteChannel()
        Dim sHandledException As String = String.Empty
        Try
            moChannel = CRemoting.InitializeRemoteChannel(0, False, System.Runtime.Serialization.Formatters.TypeFilterLevel.Full)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            ' sHandledException starts empty and is passed to FilterNativeException; whatever it
            ' holds afterwards is logged after the managed stack trace, under a separator, so
            ' managed and native details land in one log entry.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub
    Private Sub TerminateRemoteChannel()
        ' Clearing moChannel after the call means a second Dispose passes Nothing to CRemoting
        ' rather than the already terminated channel.
        CRemoting.TerminateRemoteChannel(moChannel)

        moChannel = Nothing
    End Sub
    ''' <summary>
    ''' Sets up error logging for this library and each library it drives, recreating the library
    ''' objects first so each InitError call reaches a fresh instance. The base module's InitError
    ''' runs outside the inner Try, so a failure there gets no stage message and goes straight to
    ''' the outer filter.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sHandledException As String = String.Empty
        Dim nStage As Integer
        Try
            'Initializes the error handling for the base dll
            Call modOTError.InitError(sPath, sLogFileName)

            ' The inner Try exists to name the failing step: nStage is raised after each step
            ' succeeds, and the Catch maps its value to a message, logs it and rethrows so the
            ' outer filter still decides whether the exception is logged or propagated.
            Try

                ' Example: if creating the stops library throws, nStage is still 2 from the line
                ' after the indicators were created, so the log reads "Unable to create the stops
                ' library object 2". A failure in SetLogFileName or in the indicator constructor
                ' leaves nStage at 1.
                nStage = 1
                SetLogFileName(sLogFileName)

                moIndicatorsLib = New VTIndi110.CNSIndicatorMain
                nStage = 2
                moStopsLib = New VTStops110.CStopsLib
                nStage = 3
                moSystemsLib = New QuareRo.CSystemsLib
                nStage = 4
                ' goNeuralNetworkLib and goGeneticAlgorithmLib are not among the fields declared
                ' in this class; AddFilterException, ErrorOccurred and ResetError call them
                ' directly, so those methods depend on them having been created here.
                goNeuralNetworkLib = New VTNeuralNetworkSolver110.CNeuralNetworkLib
                nStage = 5
                goGeneticAlgorithmLib = New VTGeneticAlgorithmSolver110.CGeneticAlgorithmLib
                nStage = 6
                moDataStoreLib = New VTDataStoreAPI110.CDataStoreLib
                nStage = 7
                moBaseLib = New ZenveLor.CBaseLib
                nStage = 8

                msLogFileName = sLogFileName

                'Initializes the error handling for the Data Store dll
                moDataStoreLib.InitError(sPath, sLogFileName)

                nStage = 9
                'Initializes the error handling for the GA dll
                goGeneticAlgorithmLib.InitError(sPath, sLogFileName)

                nStage = 10
                'Initializes the error handling for the indicators dll
                moIndicatorsLib.InitError(sPath, sLogFileName)

                nStage = 11
                'Initializes the error handling for the Language dll
                VTLanguage110.modErrorLanguage.InitError(sPath, sLogFileName)


                nStage = 12
                'Initializes the error handling for the NeuralNet dll
                goNeuralNetworkLib.InitError(sPath, sLogFileName)

                nStage = 13
                'Initializes the error handling for the Stops dll
                moStopsLib.InitError(sPath, sLogFileName)

                nStage = 14
                'Initializes the error handling for the Systems dll
                moSystemsLib.InitError(sPath, sLogFileName)

                nStage = 15
                'Initializes the error handling for the VBA dll
                modOTError.InitError(sPath, sLogFileName)

                nStage = 16
                'Initializes the error handling for the utilitiy dll
                modUtility.InitError(sPath, sLogFileName)

                ' Stage 17 marks completion; no Case handles it because the Catch can no longer be
                ' reached once this line has run.
                nStage = 17
            Catch ex As System.Exception
                Dim sMessage As String
                Select Case nStage
                    Case 0
                        sMessage = "Pre-other libraries " & nStage.ToString
                    Case 1
                        sMessage = "Unable to create the indicator library object " & nStage.ToString
                    Case 2
                        sMessage = "Unable to create the stops library object " & nStage.ToString
                    Case 3
                        sMessage = "Unable to create the systems library object " & nStage.ToString
                    Case 4
                        sMessage = "Unable to create the NN library object " & nStage.ToString
                    Case 5
                        sMessage = "Unable to create the GA library object " & nStage.ToString
                    Case 6
                        sMessage = "Unable to create the DataStore library object " & nStage.ToString
                    Case 7
                        sMessage = "Unable to create the Base library object " & nStage.ToString

                    Case 8
                        sMessage = "Unable to initialize DataStore error handling " & nStage.ToString
                    Case 9
                        sMessage = "Unable to initialize GA error handling " & nStage.ToString
                    Case 10
                        sMessage = "Unable to initialize indicators error handling " & nStage.ToString
                    Case 11
                        sMessage = "Unable to initialize Language error handling " & nStage.ToString
                    Case 12
                        sMessage = "Unable to initialize NN error handling " & nStage.ToString
                    Case 13
                        sMessage = "Unable to initialize stops error handling " & nStage.ToString
                    Case 14
                        sMessage = "Unable to initialize systems error handling " & nStage.ToString
                    Case 15
                        sMessage = "Unable to initialize VBA error handling " & nStage.ToString
                    Case 16
                        sMessage = "Unable to initialize utility error handling " & nStage.ToString
                    Case Else
                        sMessage = "Unable to initialize " & nStage.ToString & " error handling (unknown label)"
                End Select
                modOTError.Log(sMessage)
                ' Rethrows the same exception object to the outer Catch, whose filter decides
                ' whether it is logged here or leaves InitError.
                Throw ex
            End Try
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try

    End Sub

    ''' <summary>
    ''' Shorthand that registers the exception type with error number 0.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sHandledException As String = String.Empty
        Try
            AddFilterException(sExceptionTypeName, 0)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Passes the exception type name and error number to each library's error module in the same
    ''' order InitError uses; modOTError receives it both first and last. Within this class
    ''' goGeneticAlgorithmLib and goNeuralNetworkLib are set only in InitError, so that call must
    ''' come first.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sHandledException As String = String.Empty
        Try
            'Initializes the error handling for the base dll
            modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the Data Store dll
            moDataStoreLib.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the GA dll
            goGeneticAlgorithmLib.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the indicators dll
            moIndicatorsLib.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the translation / language dll
            VTLanguage110.modErrorLanguage.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the NeuralNet dll
            goNeuralNetworkLib.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the Stops dll
            moStopsLib.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the Systems dll
            moSystemsLib.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the VBA dll
            modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
            'Initializes the error handling for the utility dll
            modUtility.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reinitalizes the security (unloads all user login information)
    ''' </summary>
    Public Sub ReInitialize()
        ' goSecurity is created in Initialize; before that call this method does nothing.
        Dim sHandledException As String = String.Empty
        Try
            If goSecurity IsNot Nothing Then
                goSecurity.Initialize()
            End If
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether any library reports an error by OR-ing eleven checks; Or, not OrElse,
    ''' evaluates every call even after one returns True, and modOTError is asked twice. If the
    ''' filter catches an exception, the function returns its default, False.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Dim sHandledException As String = String.Empty
        Try
            'Checks if an error occured in any of the dll's.
            ErrorOccurred = modOTError.ErrorOccurred() Or _
                            moIndicatorsLib.ErrorOccurred() Or _
                            moStopsLib.ErrorOccurred() Or _
                            moSystemsLib.ErrorOccurred() Or _
                            modUtility.ErrorOccurred() Or _
                            VTLanguage110.modErrorLanguage.ErrorOccurred Or _
                            modOTError.ErrorOccurred Or _
                            goGeneticAlgorithmLib.ErrorOccurred Or _
                            goNeuralNetworkLib.ErrorOccurred Or _
                            moDataStoreLib.ErrorOccurred Or _
                            moBaseLib.ErrorOccurred

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' Clears the error state of the same eleven sources, in the same order, that ErrorOccurred
    ''' checks; one call throwing stops the later ones from being reset.
    ''' </summary>
    Public Sub ResetError()
        Dim sHandledException As String = String.Empty
        Try
            'Reset the error's in the various dll's
            modOTError.ResetError()
            moIndicatorsLib.ResetError()
            moStopsLib.ResetError()
            moSystemsLib.ResetError()
            modUtility.ResetError()
            VTLanguage110.modErrorLanguage.ResetError()
            modOTError.ResetError()
            goGeneticAlgorithmLib.ResetError()
            goNeuralNetworkLib.ResetError()
            moDataStoreLib.ResetError()
            moBaseLib.ResetError()
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub


    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sHandledException As String = String.Empty
        Try
            ' Raises error -1 when bErrorHasBeenSolved is True and -2 otherwise, sending a known
            ' error through the same filter and LogError path that real failures take.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CVotingEngineLib.TestErrorHandling", "Testing error handling")
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards the test flag to the indicators library; an exception leaving it passes through
    ''' this class's filter as well, as in the systems and stops variants below.
    ''' </summary>
    Public Sub TestIndicatorsErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sHandledException As String = String.Empty
        Try
            moIndicatorsLib.TestErrorHandling(bErrorHasBeenSolved)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub
    Public Sub TestSystemsErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sHandledException As String = String.Empty
        Try
            moSystemsLib.TestErrorHandling(bErrorHasBeenSolved)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub
    Public Sub TestStopsErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sHandledException As String = String.Empty
        Try
            moStopsLib.TestErrorHandling(bErrorHasBeenSolved)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' gbDebug is not declared in this class, so the assignment affects every reader of that flag,
    ''' not just this instance.
    ''' </summary>
    Public Sub SetDebugMode(ByVal bDebug As Boolean)
        Dim sHandledException As String = String.Empty
        Try
            gbDebug = bDebug
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try

    End Sub

    ''' <summary>
    ''' Prepares loading and returns at once: registers this instance as goIVotingEngineLib, ensures
    ''' an SDK folder exists under sAppPath, creates mcolPaths and queues InitVotingEngineDoIt on
    ''' the thread pool. sAppPath is used only for the SDK folder; the pool thread reads AppPath
    ''' itself.
    ''' </summary>
    Public Sub InitVotingEngine(ByVal sAppPath As String)
        Dim sHandledException As String = String.Empty
        Try
            Dim sError As String

            goIVotingEngineLib = Me

            If Not IO.Directory.Exists(sAppPath & "\SDK") Then IO.Directory.CreateDirectory(sAppPath & "\SDK")

            ' mcolPaths must exist before the work item is queued, since the pool thread starts
            ' filling it as soon as it runs.
            mcolPaths = New SortedList
            ThreadPool.QueueUserWorkItem(AddressOf InitVotingEngineDoIt)

            With gtsOptimize
                sError = CStr(.TraceError)
            End With

            ' Hands the base library delegates to the creation and NN strategy-linking functions,
            ' so objects it builds come through this class; this line can run while the pool
            ' thread is still loading catalogs.
            moBaseLib.InitSDK(AddressOf CreatePlottableObject, AddressOf LoadPlottableStrategyBlock)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try

    End Sub

    ''' <summary>
    ''' Blocks until InitVotingEngine's pool work has finished, pumping Windows messages every 10 ms
    ''' so a UI thread keeps responding; InitVotingEngine must have been called first, as the loop
    ''' ends only when mbInitialized turns True. Returns the first flagged plug-in path from
    ''' ValidatePlugins, or Nothing.
    ''' </summary>
    Public Function WaitInitVotingEngine() As String
        Dim sHandledException As String = String.Empty
        Try
            While mbInitialized = False
                Application.DoEvents()
                Thread.Sleep(10)
            End While

            ' Scripts are compiled before they are added, so AddVBAScript sees the current
            ' compiled scripts; compile errors are logged, not raised.
            Compile()

            'Insert VBA scripts that could have changed:
            If goSecurity.AuthorizedPRO Then AddUserScripts()

            ' Quick indicators and measurements are added for every licence, unlike the user
            ' scripts above which require PRO; goSecurity must already exist through Initialize
            ' for the PRO check to run.
            AddVBAScript(enumVBAScriptType.enuQuickIndicator, gcolAllIndicators, gcolAllIndicatorsPath, gcolAllIndicatorObjects, "VBAQuickIndicator.")
            AddVBAScript(enumVBAScriptType.enuMeasurement, gcolAllMeasurements, gcolAllMeasurementsPath, Nothing, "VBAMeasurement.")

            Return ValidatePlugins(mcolPaths)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' The user's scripts (indicators, filters, stops, systems) join the lists: under the PRO
    ''' licence only, at the start and whenever the IDE compiles.
    ''' </summary>
    Public Sub AddUserScripts()
        ' Each call gives the script type, the name list, the path list, the object list (Nothing
        ' for filters) and the ProgID prefix; these prefixes are the ones CreatePlottableObject
        ' tests to pick a VBA wrapper class instead of loading an assembly. There is no filtered
        ' Try here, so an exception reaches the caller directly.
        AddVBAScript(enumVBAScriptType.enuIndicator, gcolAllIndicators, gcolAllIndicatorsPath, gcolAllIndicatorObjects, "VBAIndicator.")
        AddVBAScript(enumVBAScriptType.enuFilter, gcolAllFilters, gcolAllfiltersPath, Nothing, "VBAFilter.")
        AddVBAScript(enumVBAScriptType.enuStop, gcolAllStops, gcolAllStopsPath, gcolAllStopObjects, "VBAStop.")
        AddVBAScript(enumVBAScriptType.enuSystem, gcolAllSystems, gcolAllSystemsPath, gcolAllSystemObjects, "VBASystem.")
    End Sub

    ''' <summary>
    ''' Compiles the user's scripts (indicators, systems, stops, filters, measurements) before
    ''' they are added to the lists; the errors go to the log.
    ''' </summary>
    Private Sub Compile()
        ' Logs only when Compile returns False and produced error text; a failed compile with
        ' empty text, or a successful one, logs nothing, and neither case stops the caller.
        Dim sErrors As String = String.Empty
        If Not CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileAll, String.Empty, False, False, True, False, Date.MinValue, sErrors) AndAlso Len(sErrors) > 0 Then
            Log(sErrors)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread: fills the catalogs in a fixed order, gives the language
    ''' library the finished indicator list, then sets mbInitialized. There is no handler here, so
    ''' the flag is set only after every step returns; oState is not read.
    ''' </summary>
    Private Sub InitVotingEngineDoIt(ByVal oState As Object)
        Dim sAppPath As String

        sAppPath = AppPath

        InitializeIndicators(sAppPath, mcolPaths)
        InitializeStops(sAppPath, mcolPaths)
        InitializeSystems(sAppPath, mcolPaths)
        InitializeFilters(sAppPath, mcolPaths)
        InitializeStrategyBlocks(sAppPath, mcolPaths)
        InitializeMeasurements(sAppPath, mcolPaths)
        InitializePrivoTraMethods(sAppPath, mcolPaths)

        ' Runs after all catalogs are loaded so the language library receives the indicator list
        ' complete.
        moLanguageLib.InitSDK(gcolAllIndicators)

        mbInitialized = True
    End Sub

    ''' <summary>
    ''' Stores the manager in a variable not declared in this class, where other code can reach it;
    ''' Nothing is stored as given. SetFulcrumManager below does the same for the fulcrum manager.
    ''' </summary>
    Public Sub SetTradePlanManager(ByVal oTradePlanManager As ZenveLor.ITradePlanManager)
        Dim sHandledException As String = String.Empty
        Try
            goTradePlanManager = oTradePlanManager

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try

    End Sub

    Public Sub SetFulcrumManager(ByVal oFulcrumManager As ZenveLor.IFulcrumManager)
        Dim sHandledException As String = String.Empty
        Try
            goFulcrumManager = oFulcrumManager

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns parallel arrays for indicators, stops, systems and strategy blocks: each Key array
    ''' holds a list's keys and its partner array the value at the same index. An empty list gives
    ''' ReDim x(-1), a zero-length array. For indicators the keys are names and the values ProgIDs,
    ''' as CreateIndicatorObjectByName reads them.
    ''' </summary>
    Public Sub GetSDKProgIDs(ByRef asIndicators() As String, ByRef asIndicatorsKey() As String, ByRef asStops() As String, ByRef asStopsKey() As String, ByRef asSystems() As String, ByRef asSystemsKey() As String, ByRef asBlocks() As String, ByRef asBlocksKey() As String)
        Dim sHandledException As String = String.Empty
        Try
            Dim nCount As Integer

            ReDim asIndicators(gcolAllIndicators.Count - 1)
            ReDim asIndicatorsKey(gcolAllIndicators.Count - 1)
            ReDim asStops(gcolAllStops.Count - 1)
            ReDim asStopsKey(gcolAllStops.Count - 1)
            ReDim asSystems(gcolAllSystems.Count - 1)
            ReDim asSystemsKey(gcolAllSystems.Count - 1)
            ReDim asBlocks(gcolAllStrategyBlocks.Count - 1)
            ReDim asBlocksKey(gcolAllStrategyBlocks.Count - 1)

            For nCount = 0 To gcolAllIndicators.Count - 1
                asIndicators(nCount) = CStr(gcolAllIndicators.GetByIndex(nCount))
                asIndicatorsKey(nCount) = CStr(gcolAllIndicators.GetKey(nCount))
            Next

            For nCount = 0 To gcolAllStops.Count - 1
                asStops(nCount) = CStr(gcolAllStops.GetByIndex(nCount))
                asStopsKey(nCount) = CStr(gcolAllStops.GetKey(nCount))
            Next

            For nCount = 0 To gcolAllSystems.Count - 1
                asSystems(nCount) = CStr(gcolAllSystems.GetByIndex(nCount))
                asSystemsKey(nCount) = CStr(gcolAllSystems.GetKey(nCount))
            Next

            ' CopyTo fills both arrays in the list's sorted order, so keys and values still pair
            ' by index; every value must be a String for the copy into a String array to succeed.
            gcolAllStrategyBlocks.Values.CopyTo(asBlocks, 0)
            gcolAllStrategyBlocks.Keys.CopyTo(asBlocksKey, 0)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' The lookup matches keys with the comparer of gcolAllIndicators, so case sensitivity follows
    ''' however that list was built.
    ''' </summary>
    Public Function ContainsIndicator(ByVal sName As String) As Boolean
        Dim sHandledException As String = String.Empty
        Try
            Return gcolAllIndicators.ContainsKey(sName)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' Scans the loaded plug-in paths and returns the first one flagged, or Nothing when none is.
    ''' Only entries of type 0 are checked: a path without "DChannelSystem" is returned at once, and
    ''' one containing it is returned only under the MoneyZone2 licence and when it starts with
    ''' "VTMoneyZone110". Example: type-0 "C:\P\X.dll" is returned;
    ''' "VTMoneyZone110\DChannelSystem.dll" is returned with that licence and passed over without
    ''' it.
    ''' </summary>
    Private Function ValidatePlugins(ByVal colPaths As SortedList) As String
        Dim nCount As Integer
        Dim nType As Integer

        For nCount = 0 To colPaths.Count - 1
            nType = CType(colPaths.GetByIndex(nCount), Integer)

            If nType = 0 Then
                If InStr(CType(colPaths.GetKey(nCount), String), "DChannelSystem", CompareMethod.Text) <= 0 Then
                    Return CType(colPaths.GetKey(nCount), String)
                ElseIf goSecurity.AuthorizedMoneyZone2 AndAlso InStr(CType(colPaths.GetKey(nCount), String), "VTMoneyZone110", CompareMethod.Text) = 1 Then
                    Return CType(colPaths.GetKey(nCount), String)
                End If
            End If
        Next


        Return Nothing
    End Function

    Public Sub Initialize()
        Dim sHandledException As String = String.Empty
        Try
            ' The licence object (090's CSecurity) of this library, created here as the other
            ' libraries create theirs; it grants only what the signed-in user is entitled to.
            If goSecurity Is Nothing Then goSecurity = New CSecurity
            ' Initialize is called even when goSecurity already existed, so calling this method
            ' again resets it just as ReInitialize does.
            goSecurity.Initialize()

            Dim sThreadName As String
            ' The thread calling Initialize is logged as the main thread, with both its managed id
            ' and the id from AppDomain.GetCurrentThreadId, which can differ.
            If Thread.CurrentThread IsNot Nothing Then sThreadName = Thread.CurrentThread.ManagedThreadId.ToString Else sThreadName = "N/A"

            Log("Application Main Thread Id: Managed={0}, Non-Managed={1}", sThreadName, AppDomain.GetCurrentThreadId)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    Public Sub ForceGC()
        Dim sHandledException As String = String.Empty
        Try
            ForceGCShared()
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Collect queues unreachable objects that have finalizers; WaitForPendingFinalizers blocks
    ''' until those finalizers have run, so memory they release is reclaimed only by a later
    ''' collection. Shared so it works without an instance; ForceGC just forwards here.
    ''' </summary>
    Public Shared Sub ForceGCShared()
        Dim sHandledException As String = String.Empty
        Try
            GC.Collect()
            GC.WaitForPendingFinalizers()

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns references to the shared lists themselves, so changes the caller makes show up in
    ''' every creation function here, and later updates from script notifications are visible to the
    ''' caller.
    ''' </summary>
    Public Sub GetSDKCollections(ByRef colAllStops As SortedList, ByRef colAllIndicators As SortedList, ByRef colAllSystems As SortedList)
        Dim sHandledException As String = String.Empty
        Try
            colAllStops = gcolAllStops
            colAllIndicators = gcolAllIndicators
            colAllSystems = gcolAllSystems

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed name by which the script notifier identifies this listener.
    ''' </summary>
    Public ReadOnly Property VBAScriptNotifyName() As String Implements IOTVBAScriptNotify.VBAScriptNotifyName
        Get
            Dim sHandledException As String = String.Empty
            Try
                Return "CVotingEngineLib"

            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property VBAScriptNotifyPriority() As enumNotifyPriority Implements IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Dim sHandledException As String = String.Empty
            Try
                Return enumNotifyPriority.enuMedium

            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The notifier assigns the id through the setter; the getter returns it unchanged.
    ''' </summary>
    Public Property VBAScriptNotifyUniqueID() As Integer Implements IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Dim sHandledException As String = String.Empty
            Try
                Return mnVBAScriptUniqueID

            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
            End Try
        End Get
        Set(ByVal nVBAScriptUniqueID As Integer)
            mnVBAScriptUniqueID = nVBAScriptUniqueID
        End Set
    End Property

    ''' <summary>
    ''' Refreshes every script category rather than only the entries in anType and asProgID, which
    ''' are not read; user scripts again need PRO, quick indicators and measurements do not. No
    ''' compile is run here.
    ''' </summary>
    Public Sub VBAScriptChanged(ByRef anType() As enumVBAScriptType, ByRef asProgID() As String) Implements IOTVBAScriptNotify.VBAScriptChanged
        Dim sHandledException As String = String.Empty
        Try
            'Update the user's indicators, filters, stops and systems (under the PRO licence only)
            If goSecurity.AuthorizedPRO Then AddUserScripts()
            AddVBAScript(enumVBAScriptType.enuQuickIndicator, gcolAllIndicators, gcolAllIndicatorsPath, gcolAllIndicatorObjects, "VBAQuickIndicator.")
            'Update measurements
            AddVBAScript(enumVBAScriptType.enuMeasurement, gcolAllMeasurements, gcolAllMeasurementsPath, Nothing, "VBAMeasurement.")

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a deleted script from the lists of its type; indicators and quick indicators share
    ''' the indicator lists, and filters and measurements have no object list. enuInvalid and any
    ''' value not listed leave the lists unchanged.
    ''' </summary>
    Public Sub VBAScriptDeleted(ByVal nType As enumVBAScriptType, ByVal sProgId As String) Implements IOTVBAScriptNotify.VBAScriptDeleted
        Dim sHandledException As String = String.Empty
        Try

            Select Case nType
                Case enumVBAScriptType.enuIndicator
                    DeleteVBAScript(sProgId, gcolAllIndicators, gcolAllIndicatorsPath, gcolAllIndicatorObjects)
                Case enumVBAScriptType.enuQuickIndicator
                    DeleteVBAScript(sProgId, gcolAllIndicators, gcolAllIndicatorsPath, gcolAllIndicatorObjects)
                Case enumVBAScriptType.enuSystem
                    DeleteVBAScript(sProgId, gcolAllSystems, gcolAllSystemsPath, gcolAllSystemObjects)
                Case enumVBAScriptType.enuStop
                    DeleteVBAScript(sProgId, gcolAllStops, gcolAllStopsPath, gcolAllStopObjects)
                Case enumVBAScriptType.enuFilter
                    DeleteVBAScript(sProgId, gcolAllFilters, gcolAllfiltersPath, Nothing)
                Case enumVBAScriptType.enuMeasurement
                    DeleteVBAScript(sProgId, gcolAllMeasurements, gcolAllMeasurementsPath, Nothing)
                Case enumVBAScriptType.enuInvalid
                Case enumVBAScriptType.enuInvalid
                Case enumVBAScriptType.enuInvalid
                Case enumVBAScriptType.enuInvalid
                Case enumVBAScriptType.enuInvalid
                Case enumVBAScriptType.enuInvalid
            End Select

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is done on the final change call; list updates happen in VBAScriptChanged.
    ''' </summary>
    Public Sub VBAScriptChangedFinalCall() Implements IOTVBAScriptNotify.VBAScriptChangedFinalCall
        Dim sHandledException As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub
    Public Sub DelegatesUpdated(ByVal nType As enuVBACompileProject) Implements IOTVBAScriptNotify.DelegatesUpdated
        Dim sHandledException As String = String.Empty
        Try

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub
#Region "New Object Creation"
    ''' <summary>
    ''' Shared entry that loads the user's saved settings; these are applied only to objects loaded
    ''' from an assembly, not to VBA script wrappers.
    ''' </summary>
    Public Shared Function CreatePlottableObjectWithUserSettings(ByVal sPath As String, ByVal sProgID As String) As CPlottableBase
        Dim sHandledException As String = String.Empty
        Try
            Return CreatePlottableObject(sPath, sProgID, True)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    Public Shared Function CreatePlottableObject(ByVal sPath As String, ByVal sProgID As String) As CPlottableBase
        Dim sHandledException As String = String.Empty
        Try
            Return CreatePlottableObject(sPath, sProgID, False)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the object by ProgID prefix, compared without case: VBA indicator, quick indicator,
    ''' system, stop, filter and measurement prefixes get the matching script wrapper built on
    ''' sPath; any other ProgID is loaded from the assembly file at sPath through
    ''' Activator.CreateInstanceFrom and unwrapped. Example: "vbaquickindicator.Trend" gives New
    ''' CVBAIndicator(sPath, True).
    ''' </summary>
    Private Shared Function CreatePlottableObject(ByVal sPath As String, ByVal sProgID As String, ByVal bLoadUserSettings As Boolean) As CPlottableBase
        Dim oHandle As ObjectHandle
        Dim oNS As CPlottableBase

        'Create the object
        Try
            ' Left returns the whole string when sProgID is shorter than the prefix, so a short
            ' ProgID simply fails the comparison.
            If StrComp(Left(sProgID, "VBAIndicator.".Length), "VBAIndicator.", vbTextCompare) = 0 Then
                oNS = New CVBAIndicator(sPath, False)
            ElseIf StrComp(Left(sProgID, "VBAQuickIndicator.".Length), "VBAQuickIndicator.", vbTextCompare) = 0 Then
                oNS = New CVBAIndicator(sPath, True)
            ElseIf StrComp(Left(sProgID, "VBASystem.".Length), "VBASystem.", vbTextCompare) = 0 Then
                oNS = New CVBASystem(sPath)
            ElseIf StrComp(Left(sProgID, "VBAStop.".Length), "VBAStop.", vbTextCompare) = 0 Then
                oNS = New CVBAStop(sPath)
            ElseIf StrComp(Left(sProgID, "VBAFilter.".Length), "VBAFilter.", vbTextCompare) = 0 Then
                oNS = New CVBAFilter(sPath)
            ElseIf StrComp(Left(sProgID, "VBAMeasurement.".Length), "VBAMeasurement.", vbTextCompare) = 0 Then
                oNS = New CVBAMeasurement(sPath)
            Else
                oHandle = Activator.CreateInstanceFrom(sPath, sProgID)
                oNS = CType(oHandle.Unwrap(), CPlottableBase)

                ' User settings are read from goGlobals.goIni under the object's ShortName, after
                ' it has been unwrapped.
                If bLoadUserSettings Then LoadPlottable(oNS, True, True, goGlobals.goIni, oNS.ShortName)
            End If

            If oNS IsNot Nothing Then
                ' Copies Library from the catalog object with the same indicator Name or system
                ' ShortName; stops, filters and measurements keep the Library they were created
                ' with.
                If TypeOf oNS Is CIndicatorBase AndAlso gcolAllIndicatorObjects.ContainsKey(oNS.Name) Then
                    oNS.Library = gcolAllIndicatorObjects(oNS.Name).Library
                ElseIf TypeOf oNS Is CSystemBase AndAlso gcolAllSystemObjects.ContainsKey(oNS.ShortName) Then
                    oNS.Library = gcolAllSystemObjects(oNS.ShortName).Library
                End If
            End If

            Return oNS

        Catch ex As System.Exception
            ' Any creation failure is logged as an invalid version of the file and rethrown
            ' wrapped in CException with the Err number and description; the public wrappers'
            ' filter then decides whether it is logged or propagated.
            Log("CreatePlottableObject(" & sProgID & "): Invalid version detected of: '" & sPath & "'!")
            Throw New CException(Err.Number, Err.Description, ex)
        End Try
    End Function

    Public Shared Function CreatePlottableObject(ByVal sProgID As String) As CPlottableBase
        Dim sHandledException As String = String.Empty
        Try
            Return CreatePlottableObject(sProgID, False)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    Public Shared Function CreatePlottableObjectWithUserSettings(ByVal sProgID As String) As CPlottableBase
        Dim sHandledException As String = String.Empty
        Try
            Return CreatePlottableObject(sProgID, True)
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function
    ''' <summary>
    ''' Resolves a ProgID or bare class name to a file path, then creates the object. Without a dot,
    ''' the name is matched as a class-name suffix in the indicator, system, stop and measurement
    ''' paths (not filters), and FindPathByClassName rewrites sProgID to the full key found; with a
    ''' dot, each path list is looked up directly, filters included. Example: "RSI" matching key
    ''' "Indi.RSI" continues as ProgID "Indi.RSI".
    ''' </summary>
    Private Shared Function CreatePlottableObject(ByVal sProgID As String, ByVal bLoadUserSettings As Boolean) As CPlottableBase
        Dim sPath As String
        Dim oRet As CPlottableBase = Nothing

        If sProgID.IndexOf(".") < 0 Then
            sPath = FindPathByClassName(gcolAllIndicatorsPath, sProgID, sProgID)
            If sPath Is Nothing Then sPath = FindPathByClassName(gcolAllSystemsPath, sProgID, sProgID)
            If sPath Is Nothing Then sPath = FindPathByClassName(gcolAllStopsPath, sProgID, sProgID)
            If sPath Is Nothing Then sPath = FindPathByClassName(gcolAllMeasurementsPath, sProgID, sProgID)

        Else
            ' The non-generic SortedList indexer returns Nothing for a missing key and CStr keeps
            ' Nothing, which is what moves the lookup on to the next list.
            sPath = CStr(gcolAllIndicatorsPath(sProgID))
            If sPath Is Nothing Then sPath = CStr(gcolAllSystemsPath(sProgID))
            If sPath Is Nothing Then sPath = CStr(gcolAllStopsPath(sProgID))
            If sPath Is Nothing Then sPath = CStr(gcolAllfiltersPath(sProgID))
            If sPath Is Nothing Then sPath = CStr(gcolAllMeasurementsPath(sProgID))

        End If

        If Not sPath Is Nothing Then
            oRet = CreatePlottableObject(sPath, sProgID, bLoadUserSettings)
        Else
            ' Not in any catalog: with the MoneyZone2 licence a ProgID containing VTMoneyZone110
            ' gives Nothing, without it one containing VTMoneyZoneTwo110 does; others are tried as
            ' COM objects through CreateObject, and any failure there also gives Nothing, so
            ' callers must handle a Nothing result.
            Try
                'Handle error messages about applications removed from build:
                If goSecurity.AuthorizedMoneyZone2 AndAlso sProgID.IndexOf("VTMoneyZone110") >= 0 Then
                    Return Nothing
                ElseIf Not goSecurity.AuthorizedMoneyZone2 AndAlso sProgID.IndexOf("VTMoneyZoneTwo110") >= 0 Then
                    Return Nothing
                End If

                oRet = CType(CreateObject(sProgID, ""), CPlottableBase)
            Catch
                Return Nothing
            End Try
        End If

        Return oRet
    End Function

    ''' <summary>
    ''' Links an NN score indicator to a CBlockScoring strategy; every other plottable is returned
    ''' unchanged. The plottable's type name is compared without case against the NNScore
    ''' indicator's full type name.
    ''' </summary>
    Public Shared Function LoadPlottableStrategyBlock(ByVal oPlottable As CPlottableBase) As CPlottableBase
        Dim sHandledException As String = String.Empty
        Try
            'If VBA scripts should have an external strategy linked to it for them to work, do that here.
            '  This code links the NNScore indicator with a NN trading strategy so that it is easy to use a NN in any screen.
            If gLogicTypeNN Is Nothing Then gLogicTypeNN = New SortedList(Of String, CStrategyBlockBase)

            If StrComp(oPlottable.ToString, "VTARMSupport110.CIndicatorNNScore", vbTextCompare) = 0 Then
                Dim oScore As CBlockScoring
                Dim sUniqueID As String
                Dim sName As String
                Dim sKey As String

                ' Example: strategy name "Trend" with parameter 0 equal to 14 gives UniqueID "NN
                ' Score14", key "Trend;14" and settings file BaseDirectory &
                ' "Strategies\Trend.ots"; with parameter 0 at 0 the UniqueID is just "NN Score"
                ' and the key "Trend;0". A value of 14.6 is rounded by CInt to 15 in both.
                sName = oPlottable.ParameterValueString(1)

                'Both Fields are optional and Nothing may be used as a valid input value.
                sUniqueID = "NN Score"
                If oPlottable.ParameterValue(0) > 0 Then
                    sUniqueID &= CInt(oPlottable.ParameterValue(0))
                End If

                sKey = sName & ";" & CInt(oPlottable.ParameterValue(0))

                ' The cache is checked first so a block is created and its settings loaded once
                ' per key; a missing .ots file leaves the block without loaded settings, and it is
                ' still cached.
                If Not gLogicTypeNN.ContainsKey(sKey) Then
                    oScore = New CBlockScoring()

                    'Use short name for backwards compatibility for previously saved project settings
                    oScore.UniqueID = sUniqueID

                    'Load settings
                    Dim sPath As String = AppDomain.CurrentDomain.BaseDirectory & "Strategies\" & sName & ".ots"
                    If IO.File.Exists(sPath) Then
                        oScore.LoadSettings(sPath, "", "", "")
                    End If

                    gLogicTypeNN.Add(sKey, oScore)
                End If

                If gLogicTypeNN.ContainsKey(sKey) Then
                    ' Every plottable with this key receives the same block object, so a change to
                    ' it through one indicator affects all of them.
                    oPlottable.StrategyBlock = CType(gLogicTypeNN.Item(sKey), CStrategyBlockBase)
                    oPlottable.StrategyName = sName
                End If
            End If

            Return oPlottable

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' Obsolete with True turns any .NET call into a compile error, leaving the method for COM
    ''' clients; the plottable is returned through the IZalviRo interface.
    ''' </summary>
    <Obsolete("Method should only be used from within VB60!", True)> Public Function CreatePlottableObjectVB(ByVal sProgID As String) As IZalviRo
        Dim sHandledException As String = String.Empty
        Try
            Return (CreatePlottableObject(sProgID))
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    <Obsolete("Method should only be used from within VB60!", True)> Public Function CreatePlottableObjectWithUserSettingsVB(ByVal sProgID As String) As IZalviRo
        Dim sHandledException As String = String.Empty
        Try
            Return (CreatePlottableObjectWithUserSettings(sProgID))
        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' Resolves like the general creation path but only in the indicator lists; a dotted ProgID
    ''' that is not listed, or a class name with no match, returns Nothing. The CType throws if the
    ''' created object is not a CIndicatorBase.
    ''' </summary>
    Public Shared Function CreateIndicatorObject(ByVal sProgID As String) As CIndicatorBase
        Dim sHandledException As String = String.Empty
        Try
            Dim oNS As CIndicatorBase = Nothing
            Dim sPath As String

            If sProgID.IndexOf(".") < 0 Then
                sPath = FindPathByClassName(gcolAllIndicatorsPath, sProgID, sProgID)
            Else
                sPath = CStr(gcolAllIndicatorsPath(sProgID))
            End If

            If Not sPath Is Nothing Then
                oNS = CType(CreatePlottableObject(sPath, sProgID), CIndicatorBase)

                If gcolAllIndicatorObjects.ContainsKey(oNS.Name) Then oNS.Library = gcolAllIndicatorObjects(oNS.Name).Library
            End If

            Return oNS

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function
    ''' <summary>
    ''' Looks the name up in gcolAllIndicators to get the ProgID, then resolves and creates as
    ''' CreateIndicatorObject does; an unknown name returns Nothing before any path lookup.
    ''' </summary>
    Function CreateIndicatorObjectByName(ByVal sIndicatorName As String) As CIndicatorBase Implements IVotingEngineLib.CreateIndicatorObjectByName
        Dim sHandledException As String = String.Empty
        Try
            Dim oNS As CIndicatorBase = Nothing
            Dim sProgID As String
            Dim sPath As String

            If gcolAllIndicators.ContainsKey(sIndicatorName) = False Then Return Nothing

            sProgID = CStr(gcolAllIndicators(sIndicatorName))

            If sProgID.IndexOf(".") < 0 Then
                sPath = FindPathByClassName(gcolAllIndicatorsPath, sProgID, sProgID)
            Else
                sPath = CStr(gcolAllIndicatorsPath(sProgID))
            End If

            If Not sPath Is Nothing Then
                oNS = CType(CreatePlottableObject(sPath, sProgID), CIndicatorBase)

                If gcolAllIndicatorObjects.ContainsKey(oNS.Name) Then oNS.Library = gcolAllIndicatorObjects(oNS.Name).Library
            End If

            Return oNS

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' Same resolution in the system lists; Library is copied by ShortName, which the private
    ''' creation function has already done for systems.
    ''' </summary>
    Public Shared Function CreateSystemObject(ByVal sProgID As String) As CSystemBase
        Dim sHandledException As String = String.Empty
        Try
            Dim oNS As CSystemBase = Nothing
            Dim sPath As String

            If sProgID.IndexOf(".") < 0 Then
                sPath = FindPathByClassName(gcolAllSystemsPath, sProgID, sProgID)
            Else
                sPath = CStr(gcolAllSystemsPath(sProgID))
            End If

            If Not sPath Is Nothing Then
                oNS = CType(CreatePlottableObject(sPath, sProgID), CSystemBase)

                If gcolAllSystemObjects.ContainsKey(oNS.ShortName) Then oNS.Library = gcolAllSystemObjects(oNS.ShortName).Library
            End If

            Return oNS

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' Same resolution in the stop lists; no Library is copied for stops.
    ''' </summary>
    Public Shared Function CreateStopObject(ByVal sProgID As String) As CStopBase
        Dim sHandledException As String = String.Empty
        Try
            Dim oNS As CStopBase = Nothing
            Dim sPath As String

            If sProgID.IndexOf(".") < 0 Then
                sPath = FindPathByClassName(gcolAllStopsPath, sProgID, sProgID)
            Else
                sPath = CStr(gcolAllStopsPath(sProgID))
            End If

            If Not sPath Is Nothing Then
                oNS = CType(CreatePlottableObject(sPath, sProgID), CStopBase)
            End If

            Return oNS

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' The path comes from the strategy-block path list; a missing ProgID gives Nothing, and the
    ''' overload below then creates the block from this assembly.
    ''' </summary>
    Public Shared Function CreateStrategyBlock(ByVal sProgID As String) As CStrategyBlockBase
        Dim sHandledException As String = String.Empty
        Try
            Dim sPath As String

            sPath = CStr(gcolAllStrategyBlocksPath.Item(sProgID))

            Return CreateStrategyBlock(sPath, sProgID)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' ProgIDFixup first moves a ProgID containing "VotingEngine" onto the VTVotingEngine110
    ''' namespace; an empty or Nothing path falls back to the executing assembly's file.
    ''' </summary>
    Public Shared Function CreateStrategyBlock(ByVal sPath As String, ByVal sProgID As String) As CStrategyBlockBase
        Dim sHandledException As String = String.Empty
        Try
            'Create the object
            sProgID = ProgIDFixup(sProgID, "VTVotingEngine110")
            If sPath IsNot Nothing AndAlso sPath.Length > 0 Then
                Return CType(CreateDotNetObject(sProgID, sPath, False), CStrategyBlockBase)
            Else
                Return CType(CreateDotNetObject(sProgID, System.Reflection.Assembly.GetExecutingAssembly.Location, False), CStrategyBlockBase)
            End If

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    ''' <summary>
    ''' Tries the ProgID as a key first and then as a class-name suffix; the suffix search rewrites
    ''' sProgID to the full key, so the VBAMeasurement prefix test runs on the resolved key. Unknown
    ''' names return Nothing.
    ''' </summary>
    Public Shared Function CreateMeasurementObject(ByVal sProgID As String) As CMeasurementBase
        Dim sHandledException As String = String.Empty
        Try
            Dim oHandle As ObjectHandle
            Dim oNS As CMeasurementBase
            Dim sPath As String

            sPath = CStr(gcolAllMeasurementsPath(sProgID))
            If sPath Is Nothing Then sPath = FindPathByClassName(gcolAllMeasurementsPath, sProgID, sProgID)

            If Not sPath Is Nothing Then
                'Create the object
                Try
                    If StrComp(Left(sProgID, "VBAMeasurement.".Length), "VBAMeasurement.", vbTextCompare) = 0 Then
                        Return New CVBAMeasurement(sPath)
                    Else
                        oHandle = Activator.CreateInstanceFrom(sPath, sProgID)
                        Return CType(oHandle.Unwrap(), CMeasurementBase)
                    End If
                Catch ex As System.Exception
                    Log("CreatePlottableObject(" & sProgID & "): Invalid version detected of: '" & sPath & "'!")
                    Throw New CException(Err.Number, Err.Description, ex)
                End Try
            Else
                Return Nothing
            End If

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function
    ''' <summary>
    ''' Same two-step lookup in the PrivoTra method path list, without a VBA branch; every type
    ''' found is loaded from its assembly file.
    ''' </summary>
    Public Shared Function CreatePrivoTraMethodObject(ByVal sProgID As String) As CPrivoTraMethodBase
        Dim sHandledException As String = String.Empty
        Try
            Dim oHandle As ObjectHandle
            Dim oNS As CPrivoTraMethodBase
            Dim sPath As String

            sPath = CStr(gcolAllPrivoTraMethodsPath(sProgID))
            If sPath Is Nothing Then sPath = FindPathByClassName(gcolAllPrivoTraMethodsPath, sProgID, sProgID)

            If Not sPath Is Nothing Then
                'Create the object
                Try
                    oHandle = Activator.CreateInstanceFrom(sPath, sProgID)
                    Return CType(oHandle.Unwrap(), CPrivoTraMethodBase)
                Catch ex As System.Exception
                    Log("CreatePlottableObject(" & sProgID & "): Invalid version detected of: '" & sPath & "'!")
                    Throw New CException(Err.Number, Err.Description, ex)
                End Try
            Else
                Return Nothing
            End If

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function

    Public Shared Function SafeCreateVBObject(ByVal sPath As String, ByVal sProgID As String) As Object
        Dim sHandledException As String = String.Empty
        Try
            ' Only VBA indicator, quick indicator, system and stop prefixes go through
            ' CreatePlottableObject with sPath; filters, measurements and all other ProgIDs go to
            ' SafeCreateObject by ProgID alone, and sPath is then not used.
            If StrComp(Left(sProgID, "VBAIndicator.".Length), "VBAIndicator.", vbTextCompare) = 0 OrElse _
                StrComp(Left(sProgID, "VBAQuickIndicator.".Length), "VBAQuickIndicator.", vbTextCompare) = 0 OrElse _
                StrComp(Left(sProgID, "VBASystem.".Length), "VBASystem.", vbTextCompare) = 0 OrElse _
                StrComp(Left(sProgID, "VBAStop.".Length), "VBAStop.", vbTextCompare) = 0 Then
                Return CreatePlottableObject(sPath, sProgID)
            Else
                Return SafeCreateObject(sProgID)
            End If

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Function


    ''' <summary>
    ''' If ProgID contains 'VotingEngine', then replace 'VotingEngine' namespace with given namespace in ProgID
    ''' </summary>
    ''' <param name="sProgID">Original ProgID</param>
    ''' <param name="sNameSpace">Desired namespace (ex: "VTVotingEngine110")</param>
    ''' <remarks>Provides automatic backwards compatibility with prior product versions in namespace naming</remarks>
    Friend Shared Function ProgIDFixup(ByVal sProgID As String, ByVal sNameSpace As String) As String
        Dim asNSComp() As String
        ' Matching is case-insensitive and anywhere in the string, but only the first
        ' dot-separated segment is replaced. Example with sNameSpace "VTVotingEngine110":
        ' "OldVotingEngine.CBlockScoring" becomes "VTVotingEngine110.CBlockScoring", and
        ' "Lib.VotingEngineBlock" becomes "VTVotingEngine110.VotingEngineBlock".
        If InStr(sProgID, "VotingEngine", CompareMethod.Text) > 0 Then
            asNSComp = sProgID.Split("."c)
            If asNSComp.Length > 0 Then
                asNSComp(0) = sNameSpace
                sProgID = String.Join(".", asNSComp)
            End If
        End If

        Return sProgID
    End Function
    ''' <summary>
    ''' Finds the first key equal to ".Name" or ending with ".Name", ignoring case, returns its path
    ''' and sets sProgId to that key; with no match sProgId gets its original value back and Nothing
    ''' is returned. The leading dot stops "RSI" from matching "Indi.XRSI"; keys are scanned in the
    ''' list's sort order, so the earliest of several matches wins.
    ''' </summary>
    Private Shared Function FindPathByClassName(ByVal colPlottable As SortedList, ByVal sClassName As String, ByRef sProgId As String) As String
        Dim nCount As Integer
        Dim sTmp As String

        sTmp = sProgId
        ' sProgId is overwritten during the scan; sClassName was already copied by value, so
        ' callers that pass the same variable for both still search for the original name.
        sProgId = ""
        sClassName = "." & sClassName

        For nCount = 0 To colPlottable.Count - 1
            sProgId = DirectCast(colPlottable.GetKey(nCount), String)
            If String.Compare(sProgId, sClassName, True) = 0 Then
                Return DirectCast(colPlottable.GetByIndex(nCount), String)
            ElseIf String.Compare(Right(sProgId, sClassName.Length), sClassName, True) = 0 Then
                Return DirectCast(colPlottable.GetByIndex(nCount), String)
            End If
        Next

        sProgId = sTmp

        Return Nothing
    End Function
#End Region

#Region "Dispose"
    ''' <summary>
    ''' Drops the three library references, closes the remoting channel and ends the indicator,
    ''' system and stop SDK catalogs; the data store, base and language libraries and the solver
    ''' objects are left as they are.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        Dim sHandledException As String = String.Empty
        Try
            moIndicatorsLib = Nothing
            moStopsLib = Nothing
            moSystemsLib = Nothing

            TerminateRemoteChannel()

            modSDK.TerminateIndicators()
            modSDK.TerminateSystems()
            modSDK.TerminateStops()

            ' SuppressFinalize tells the runtime not to call a finalizer for this object once
            ' Dispose has run.
            System.GC.SuppressFinalize(Me)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), sHandledException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sHandledException, False)
        End Try
    End Sub


#End Region


End Class
