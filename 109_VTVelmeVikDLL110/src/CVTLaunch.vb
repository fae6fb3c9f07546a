Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports VTProcess110

''' <summary>
''' The program's launcher. 087's mdiMain creates it by its ProgID and calls PreInit with the
''' program folder and the command line, then LaunchVT with itself (IVTEXE). PreInit makes the
''' settings, the error log and the globals; LaunchVT makes the libraries and the managers (the
''' exchanges' calendars, the symbols database, the voting engine with the plug-ins, the pattern,
''' reporting, script and chart libraries, the process layer with its data server, the OmniData
''' library, the brokerage engine), opens the profile, runs the licence initialisation, asks the
''' executable for its main window and hands it the object behind the window's menus and events
''' (CVTMain, IVTMDIMain). It is also the process layer's callback (goOTProcessCallback).
''' </summary>
<ProgId("VTVelmeVikDLL110.CVTLaunch")>
Partial Public Class CVTLaunch
    Implements IVTLaunch

    Friend Const LOG_FILE As String = "VelmeVik.Log"
    Friend Const INI_SECT_DATA As String = "Data Settings"
    Friend Const INI_SECT_OPTIONS As String = "Options"
    Friend Const INI_SECT_RECENTFILES As String = "RecentProfileList"
    Friend Const DEFAULT_PROFILE As String = "Default"

    Private msCommandArgs As String = String.Empty
    Private moBusy As CBusy
    Private moMain As CVTMain

    ' The libraries, kept for the program's life.
    Friend moBaseLib As CBaseLib
    Friend moSecurity As VTIndi110.CSecurity
    Friend moVotingEngineLib As VTVotingEngine110.CVotingEngineLib
    Friend moPatternEngineLib As VTPatternEngine110.CPatternEngineLib
    Friend moPatternManager As VTPatternEngine110.CPatternManager
    Friend moReportingEngineLib As VTReportingEngine110.CReportingEngineLib
    Friend moIDE As VTVBA110.CIDE
    Friend moCoreLib As CyraLia.CCoreLib
    Friend moChartTemplateMgr As CyraLia.CChartTemplateMgr
    Friend moProcessLib As CProcessLib
    Friend moDPMgr As CDPMgr
    Friend moSignalWatch As CSignalWatch

    ''' <summary>The object behind the main window (Nothing until LaunchVT made it).</summary>
    Friend ReadOnly Property Main() As CVTMain
        Get
            Return moMain
        End Get
    End Property

    ''' <summary>
    ''' The settings (VelmeVik.otd), the error log and the busy cursor, and the globals that every
    ''' library reads, before any library is made.
    ''' </summary>
    Public Sub PreInit(ByVal sAppPath As String, ByVal sCommandArgs As String) Implements IVTLaunch.PreInit
        Dim sNative As String = String.Empty
        Try
            msCommandArgs = If(sCommandArgs, String.Empty)
            AppPath = sAppPath.TrimEnd("\"c, "/"c) & "\"
            If Len(UserAppPath) = 0 Then UserAppPath = AppPath

            ' The error log (with the real-time tracing files) and the busy cursor / progress
            ' object that every library reports to (goMouse, goProcess).
            Directory.CreateDirectory(AppPath & "Logs")
            moBusy = New CBusy
            moBaseLib = New CBaseLib
            moBaseLib.InitError(sAppPath, LOG_FILE, moBusy, moBusy)
            modUtility.InitError(sAppPath, LOG_FILE)

            If goGlobals Is Nothing Then goGlobals = New CGlobals
            If goGlobals.Utility Is Nothing Then goGlobals.Utility = New CUtility
            If goGlobals.goIni Is Nothing Then goGlobals.goIni = New CIni(AppPath & "VelmeVik.otd", "Ini")
            goGlobals.AutoTesting = (InStr(msCommandArgs, "/AutoBuild", CompareMethod.Text) > 0)
            goGlobals.Mode = enuMode.STARTUP_MODE
            Log("Starting: {0} {1}", sAppPath, msCommandArgs)
            RegisterAppPath()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' The program's folder under its App Paths key (as its installation sets it), where the version
    ''' checker finds the program's files.
    ''' </summary>
    Private Sub RegisterAppPath()
        Try
            Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & Path.GetFileName(Application.ExecutablePath))
                oKey.SetValue("", Application.ExecutablePath)
                oKey.SetValue("Path", AppPath.TrimEnd("\"c))
            End Using
        Catch ex As Exception
            Log("App Paths not registered: {0}", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Makes the libraries and the managers, opens the data and the profile, creates the main
    ''' window's object and shows the window. False when the program can't run (the executable
    ''' then closes).
    ''' </summary>
    Public Function LaunchVT(ByVal oLib As IVTEXE) As Boolean Implements IVTLaunch.LaunchVT
        Dim sNative As String = String.Empty
        Try
            Dim oUI As IVTMDIMainUI = oLib.CreateMainForm()
            moBusy.MouseForm = TryCast(oUI, INSMouseForm)
            goMainWindow = oUI.GetIWindowInfo()

            If Not StartLibraries() Then Return False

            moMain = New CVTMain(Me, oUI)
            If Not masPrivoTraMethods Is Nothing Then UpdatePrivoTraUI(masPrivoTraMethods)
            ' From here the window's menus, timers and events reach the object.
            oLib.Init(moMain)
            If Not moMain.Start() Then Return False
            goGlobals.Mode = enuMode.REAL_MODE
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The libraries in the order they depend on each other. False when a database the program
    ''' can't do without is missing.
    ''' </summary>
    Private Function StartLibraries() As Boolean
        Dim sExchanges As String = AppPath & "Database\ExchangeInfo.otd"
        Dim sSymbols As String = AppPath & "Lists\US\Symbols32.vtd"

        goProcess.ProcessMajor = TL("Starting %1...", Application.ProductName)

        ' The licence: the program's own licence object; what it doesn't grant stays closed.
        moSecurity = New VTIndi110.CSecurity
        moSecurity.Initialize()

        ' The exchanges' trade periods (065).
        If Not File.Exists(sExchanges) Then
            MsgBox(TL("The exchange database %1 is missing.", sExchanges), MsgBoxStyle.Critical)
            Return False
        End If
        Dim oTradePeriodMgr As New VTExchangeMgr110.CTradePeriodMgr
        oTradePeriodMgr.DefaultCountry = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "DefaultCountry", "US")
        oTradePeriodMgr.DefaultExchange = goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "DefaultExchange", "NASDAQ")
        oTradePeriodMgr.CheckDatabaseVersion(sExchanges, AppPath & "Database\ExchangeInfo_Install.otd")
        oTradePeriodMgr.InitializeADO(sExchanges)
        goTradePeriodMgr = oTradePeriodMgr

        ' The symbols database (names, exchanges, commodities) and the real-time event priorities.
        If File.Exists(sSymbols) Then goGlobals.gdbSymbols = modUtility.goDBEngine().OpenDatabase(sSymbols)
        goEventProcessingManager = New CEventProcessingManager

        ' The process layer calls back here; the script IDE and the plug-in loader come first.
        goOTProcessCallback = Me
        moVotingEngineLib = New VTVotingEngine110.CVotingEngineLib
        moVotingEngineLib.InitError(AppPath, LOG_FILE)
        moVotingEngineLib.Initialize()
        moVotingEngineLib.InitVotingEngine(AppPath.TrimEnd("\"c))
        moIDE = New VTVBA110.CIDE

        moPatternEngineLib = New VTPatternEngine110.CPatternEngineLib
        moPatternEngineLib.InitError(AppPath, LOG_FILE)
        moPatternManager = New VTPatternEngine110.CPatternManager
        moPatternManager.Initialize()

        moReportingEngineLib = New VTReportingEngine110.CReportingEngineLib
        moReportingEngineLib.InitError(AppPath, LOG_FILE)
        moReportingEngineLib.Initialize()

        ' The profile, its timeframes and strategies (goVote), and the world over it.
        moSignalWatch = New CSignalWatch(Me)
        OpenProfile(LastProfilePath())

        ' The process layer, its data server and its analysis server.
        moProcessLib = New CProcessLib
        moProcessLib.InitError(AppPath, LOG_FILE)
        moProcessLib.Init()
        moDPMgr = New CDPMgr
        Dim oIndicatorLib As New VTIndi110.CIndicatorLib
        VTLanguage110._modIndicators._Initialize(oIndicatorLib)
        Call New QuariVex.CNSDataLib().Initialize(AppPath.TrimEnd("\"c), OmniDataPath(), moDPMgr, oIndicatorLib, moSignalWatch)
        modMain.goDataServer = New CDataServer
        ' The other libraries (the profile's timeframes) reach it as ZenveLor's goIDataServer.
        ZenveLor.modMain.goIDataServer = modMain.goDataServer
        modMain.goDataServer.UIObject = New CyraLia.frmServerSettings
        modMain.goAnalyzeServer = New CAnalyzeServer
        modMain.goTransform = New CTransform
        modMain.goTransform.LoadUserPreferences(moSecurity.AuthorizedRT)
        LoadTimeframes()
        StartOmniData()

        ' The plug-ins are loaded on a thread of the voting engine's; the user's scripts compile
        ' against them, and join the lists under the PRO licence only, before the chart templates
        ' load their plots.
        Dim sBadPlugin As String = moVotingEngineLib.WaitInitVotingEngine()
        If Len(sBadPlugin) > 0 Then Log("Plug-in not loaded: {0}", sBadPlugin)
        moIDE.InitCompileGlobals()

        ' The chart library: the templates and the easy setups.
        moCoreLib = New CyraLia.CCoreLib
        moCoreLib.InitError(AppPath, LOG_FILE, moBusy, moBusy)
        moCoreLib.InitCore(moVotingEngineLib, moPatternManager, moChartTemplateMgr)
        moChartTemplateMgr.Initialize(moSignalWatch)
        ' New charts take the default template: the shipped one until the user chooses another.
        moChartTemplateMgr.EditChartBehaviour = CType(goGlobals.goIni.LoadData(INI_SECT_OPTIONS, "EditChartBehaviour", CInt(moChartTemplateMgr.EditChartBehaviour)), CyraLia.CChartTemplateMgr.enuEditChart)
        If Len(moChartTemplateMgr.DefaultTemplate) = 0 AndAlso Not moChartTemplateMgr.GetTemplate("Default", False) Is Nothing Then moChartTemplateMgr.DefaultTemplate = "Default"
        goEasySetupManager.Load(AppPath & "EasySetups")
        ' Its seasonality module, which the seasonality indicators and windows reach as goGlobals'.
        goGlobals.goSeasonalityModule = New CyraLia.CSeasonalityModule
        goGlobals.goSeasonalityModule.Initialize(goMainWindow.Handle)
        goGlobals.goSeasonalityModule.LoadSettings()

        ' The scripts the IDE compiles from now on, or deletes, join or leave the voting engine's
        ' lists (the charts' indicators, the systems) and the chart templates.
        moIDE.AddVBAScriptNotification(moVotingEngineLib)
        moIDE.AddVBAScriptNotification(moChartTemplateMgr)
        ' The transformation the user chose (its measurements are plug-ins, loaded by now).
        modMain.goTransform.LoadTransform()

        ' The brokerage engine: the paper accounts and the trade plans.
        StartBrokerage()
        goStrategyRunnerManager = New CStrategyRunnerManager
        InitializeStrategyRunner()

        goProcess.ProcessMajor = String.Empty
        Return True
    End Function

    ''' <summary>Strategy uploads and the server's signals sign in with the user of the data settings.</summary>
    Friend Sub InitializeStrategyRunner()
        Dim sUser As String = String.Empty, sPassword As String = String.Empty
        CDBUtils.GetNSLogin(sUser, sPassword)
        goStrategyRunnerManager.Initialize(sUser, sPassword)
    End Sub

    ''' <summary>The profile used last (the first of the recent profiles), else the default one.</summary>
    Friend Function LastProfilePath() As String
        Dim sPath As String = goGlobals.goIni.LoadData(INI_SECT_RECENTFILES, "1", "")
        If Len(sPath) > 0 AndAlso File.Exists(sPath) Then Return sPath
        Return AppPath & "PROFILES\" & DEFAULT_PROFILE & ".vtp"
    End Function

    ''' <summary>
    ''' Opens a profile (PROFILES\name.vtp, made by its settings table when new): the profile's
    ''' settings and database, its timeframes and strategies, and the world over its symbols.
    ''' </summary>
    Friend Sub OpenProfile(ByVal sProfilePath As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sProfilePath))
        If Not File.Exists(sProfilePath) AndAlso File.Exists(AppPath & "Database\Profile_Install.vtp") Then File.Copy(AppPath & "Database\Profile_Install.vtp", sProfilePath)
        If Not goGlobals.gdbProfile Is Nothing Then goGlobals.gdbProfile.Close()
        goProfile = New CProfile
        goProfile.Name = Path.GetFileNameWithoutExtension(sProfilePath)
        goProfileIni = New CIni(goProfile.ProfileDatabase, "Ini")
        ' The seasonality window's settings are the profile's (made at the start, after the first profile).
        If Not goGlobals.goSeasonalityModule Is Nothing Then goGlobals.goSeasonalityModule.LoadSettings()
        goGlobals.gdbProfile = modUtility.goDBEngine().OpenDatabase(goProfile.ProfileDatabase)
        CWorld.CreateTables(goGlobals.gdbProfile)
        ' The chart drawings of the profile's symbols.
        If Not VTProcess110.modMain.goGraphicalObjects Is Nothing Then VTProcess110.modMain.goGraphicalObjects.Terminate()
        VTProcess110.modMain.goGraphicalObjects = New CGraphicalObjects
        VTProcess110.modMain.goGraphicalObjects.Initialize(goGlobals.gdbProfile)
        ' The profile's pattern settings (its Ini and CustomPatterns tables).
        moPatternManager.LoadSettings(goProfile.ProfileDatabase)
        goWorld = New CWorld(goProfile, Me)
        modMain.goUserInterface = CType(goWorld, IVTUserInterface)
        modMain.goUserInterface.LoadUserPreferences()
        ' The profile's results database (Results\name.otr), which the strategies keep their results in.
        goGlobals.Utility.InitializeResults(goProfile.Name)
        ' The profile's strategies hear of the scripts the IDE compiles or deletes (those before no more).
        If Not goVote Is Nothing Then moIDE.RemoveVBAScriptNotification(CType(goVote, IOTVBAScriptNotify))
        goVote = New VTVotingEngine110.CStrategyManager
        moIDE.AddVBAScriptNotification(CType(goVote, IOTVBAScriptNotify))
        goProfile.LoadPeriods(True)
        ' At the start the strategies load once the brokerage's trade plan managers are set (StartBrokerage).
        If Not goBrokerManager Is Nothing Then goVote.LoadStrategies(goProfile.ProfileDatabase, goProfile.ProfileMode, Nothing, False)
        ' The profile's market date (a fixed one for a replayed or made market) is the program's
        ' clock; the profile reads its settings on first asking for its mode.
        goTradePeriodMgr.FixedMarketDate = goProfile.FixedMarketDate
        If goProfile.FixedMarketDate Then goTradePeriodMgr.MarketDate = goProfile.MarketDate
    End Sub

    ''' <summary>The data server loads the profile's timeframes (the daily one at least).</summary>
    Friend Sub LoadTimeframes()
        Dim oDataServer As CDataServer = modMain.goDataServer
        ' Only a real-time profile waits for a live feed; the others load their stored bars.
        oDataServer.EOD = Not goProfile.IsRTProfile
        oDataServer.ResetPCsToLoad()
        oDataServer.AddPCToLoad(New CPeriod(enuPeriodicity.enuPeriodDaily, 1), False)
        ' The program's timeframes (CUtility's, which the alerts and the easy setups' columns read)
        ' are the profile's, kept in its Timeframes section.
        goProfileIni.SaveData("Timeframes", "NumTimeframes", goVote.NumPeriods)
        For nIndex As Integer = 0 To goVote.NumPeriods - 1
            oDataServer.AddPCToLoad(goVote.Period(nIndex), False)
            With goVote.Period(nIndex)
                goProfileIni.SaveData("Timeframes", "Periodicity_" & nIndex, CInt(.Periodicity))
                goProfileIni.SaveData("Timeframes", "Compression_" & nIndex, CInt(.Compression))
                goProfileIni.SaveData("Timeframes", "BasePeriodicity_" & nIndex, CInt(.BasePeriodicity))
                goProfileIni.SaveData("Timeframes", "BaseCompression_" & nIndex, CInt(.BaseCompression))
                goProfileIni.SaveData("Timeframes", "Parameters_" & nIndex, .Parameters)
                goProfileIni.SaveData("Timeframes", "Voting_" & nIndex, .AnalyzeStrategies)
                goProfileIni.SaveData("Timeframes", "Patterns_" & nIndex, .AnalyzePatterns)
            End With
        Next
        goGlobals.Utility.LoadAllTimeFrames(goProfileIni)
        oDataServer.InitializeDataFeedSettings()
    End Sub

    ''' <summary>
    ''' Where the OmniData history and lists are kept: DALRIZA.INI's [OmniData] Path, else the OmniData
    ''' folder beside the program folder, as the data maintenance (044) finds it.
    ''' </summary>
    Friend Function OmniDataPath() As String
        Dim sPath As String = CIni.LoadStringFromIni(QuariVex.GetDalrizaIniFile(), "OmniData", "Path", Path.Combine(Path.GetDirectoryName(AppPath.TrimEnd("\"c)), "OmniData"))
        Directory.CreateDirectory(sPath)
        Return sPath
    End Function

    ''' <summary>
    ''' The OmniData download objects, signed in with the user of the data settings (the gateway
    ''' named in Database\VTWeb.INI), the option chains' and the scans' managers.
    ''' </summary>
    Private Sub StartOmniData()
        goOmniDataDownload = New QuariVex.CEODNSData
        goOmniDataBatchDownload = New QuariVex.CBatchDownload
        SignInOmniData()
        Dim oMarketScans As New QuariVex.CMarketScansManager
        oMarketScans.Initialize()
        goMarketScans = oMarketScans
    End Sub

    ''' <summary>The OmniData download objects take the user of the data settings (at the start, and when Edit > Data Settings chooses the batch download).</summary>
    Friend Sub SignInOmniData()
        Dim sUser As String = goGlobals.goIni.LoadData(INI_SECT_DATA, "omniData_Username", "")
        Dim sPassword As String = goGlobals.goIni.LoadData(INI_SECT_DATA, "omniData_Password", "")
        goOmniDataDownload.Initialize(sUser, sPassword, 30, 1, 1)
        goOmniDataBatchDownload.Initialize(OmniDataPath(), sUser, sPassword, False)
    End Sub

    ''' <summary>The open profile's alerts and watch list, which the alert manager keeps in the profile.</summary>
    Friend Sub LoadAlerts()
        Dim oAlerts As VTBrokerageEngine110.CVTAlertManager = TryCast(goAlertManager, VTBrokerageEngine110.CVTAlertManager)
        If oAlerts Is Nothing Then Exit Sub
        oAlerts.Terminate()
        oAlerts.Initialize(goBrokerManager.DataManager, goBrokerManager.AnalyzeManager)
    End Sub

    ''' <summary>The brokerage engine over Brokerage\Brokerage.otd, notifying the signal watch.</summary>
    Private Sub StartBrokerage()
        Dim oBrokers As New VTBrokerageEngine110.CBrokerManager
        Dim oBrokerManager As IBrokerManager = oBrokers
        goBrokerManager = oBrokerManager
        oBrokerManager.Initialize(moSignalWatch, moDPMgr, moSignalWatch, moSignalWatch, moSignalWatch, moSignalWatch, moSignalWatch, moSignalWatch, 0)
        oBrokerManager.CreateEliteTraderDeferred()
        goAlertManager = oBrokerManager.AlertManager
        LoadAlerts()
        ' The voting engine's trade plan and fulcrum blocks work through the brokerage's managers.
        moVotingEngineLib.SetTradePlanManager(oBrokerManager.GlobalTradePlanManager)
        moVotingEngineLib.SetFulcrumManager(oBrokerManager.GlobalFulcrumManager)
        goVote.LoadStrategies(goProfile.ProfileDatabase, goProfile.ProfileMode, Nothing, False)
    End Sub

    ''' <summary>The command line the program was started with.</summary>
    Friend ReadOnly Property CommandArgs() As String
        Get
            Return msCommandArgs
        End Get
    End Property

    ''' <summary>The busy cursor and progress object (goMouse, goProcess).</summary>
    Friend ReadOnly Property Busy() As CBusy
        Get
            Return moBusy
        End Get
    End Property
End Class
