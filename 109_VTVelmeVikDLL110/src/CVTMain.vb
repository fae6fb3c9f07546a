Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports VTProcess110

''' <summary>
''' The object behind the main window (IVTMDIMain, goConverted of 087): every menu, timer and
''' window event of mdiMain and of its chart windows (frmDirectX) comes here. The charts stand in
''' windows of their own, each made by the main window (IVTMDIMainUI.CreateDirectXForm) and known
''' by its id; the main window itself is window 0. This file holds the program's state, the
''' windows and their events, the timers, the status, closing and the self-tests; the menus are in
''' CVTMain.Menus.vb.
''' </summary>
Partial Public Class CVTMain
    Implements IVTMDIMain

    Private Const INI_SECT_CHARTS As String = "Charts"
    Friend Const MAIN_WINDOW As Short = 0

    Private ReadOnly moLaunch As CVTLaunch
    Private ReadOnly moUI As IVTMDIMainUI
    Private ReadOnly mcolWindows As New Dictionary(Of Short, CChartWindow)
    Private moActive As CChartWindow
    Private mnNextWindowID As Short = 1
    Private mbInitialized As Boolean
    Private mbExiting As Boolean
    Private mnDrawCommand As enuDrawCommand
    ''' <summary>The commands the process layer asked for (IOTProcessCallback.CmdRequest), run by the command timer.</summary>
    Private ReadOnly mcolCommands As New Queue(Of KeyValuePair(Of enuCommandId, Object))
    ''' <summary>The symbols queued for processing (download, analysis), run by the symbol timer.</summary>
    Private ReadOnly mcolSymbolCommands As New Queue(Of CSymbolCommand)
    ''' <summary>The symbols' analyses that ran, kept (their signals) for the charts of the symbols until another profile opens.</summary>
    Private ReadOnly mcolAnalyses As New Dictionary(Of String, CAnalyze)(StringComparer.OrdinalIgnoreCase)
    Private mdLastEODUpdate As Date

    ''' <summary>A symbol the process layer queued, and what to do with it.</summary>
    Friend Class CSymbolCommand
        Friend tSymbol As tSymbol
        Friend nPeriodicity As enuPeriodicity
        Friend nCompression As Short
        Friend nCommand As enuSymbolCommand
        Friend nPass As enuNeuralNetworkPass = enuNeuralNetworkPass.enuAnalyze
    End Class

    Friend Sub New(ByVal oLaunch As CVTLaunch, ByVal oUI As IVTMDIMainUI)
        moLaunch = oLaunch
        moUI = oUI
    End Sub

    Friend ReadOnly Property UI() As IVTMDIMainUI
        Get
            Return moUI
        End Get
    End Property

    Friend ReadOnly Property Launch() As CVTLaunch
        Get
            Return moLaunch
        End Get
    End Property

    ''' <summary>
    ''' The main window's menus (the manuals, the symbol lists, the profiles, the self-tests, what
    ''' the licence opens), its caption and timers; the window shows, and so do the profile's
    ''' charts. False when the program can't run.
    ''' </summary>
    Friend Function Start() As Boolean
        Dim oSecurity As VTIndi110.CSecurity = moLaunch.moSecurity
        Dim asTestProgIDs() As String = TestProgIDs()

        For Each sFolder As String In {"Manuals", "Lists\US", "PROFILES", "ChartBooks"}
            Directory.CreateDirectory(AppPath & sFolder)
        Next
        moUI.InitializeManuals()
        moUI.InitializeSymbolLists(Not goMarketScans Is Nothing)
        moUI.InitializeProfileList()
        moUI.InitializeTestMenus(asTestProgIDs)
        moUI.mnuTestVisible = goGlobals.AutoTesting OrElse goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_OPTIONS, "TestMenu", False)
        ' The geometry servers as the user left them (Tools or the leading indicator's popup).
        goGlobals.GeometryServer = goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_OPTIONS, "GeometryServer", False)
        UpdateMenuStatus()
        moUI.EnableMenus(True, oSecurity.AuthorizedPRO, oSecurity.AuthorizedEliteTrader)
        moUI.SetProfileCaption(goProfile.Name, goProfile.ProfileDatabase, True)
        moUI.UpdateRecentFileList(goProfile.ProfileDatabase)
        moUI.mnuToolsInitializeDatafeedCaption = TL("Initialize Datafeed")
        moUI.mnuViewChartsChecked = True
        moUI.Show()
        ' The main window's panel is window 0; its handle was made before this object existed.
        RegisterMainWindow()
        moUI.EnableTimers(True)
        StartEODUpdate()
        mbInitialized = True
        ' The charts first: opening them loads their symbols' bars, whose last values the list shows.
        OpenProfileCharts()
        If goGlobals.GeometryServer Then ConnectGeometryServer()
        RefreshFocusList()
        Return True
    End Function

    ''' <summary>
    ''' The menus of the licence's parts and of the geometry servers' switch (Tools > Disable Geometry
    ''' Server while they are on), at the start and when the switch changes.
    ''' </summary>
    Private Sub UpdateMenuStatus()
        Dim oSecurity As VTIndi110.CSecurity = moLaunch.moSecurity
        ' The licence has no flag of its own for the club, the trade throttle and CPRM 6: closed.
        moUI.UpdateMenuStatus(goGlobals.GeometryServer, oSecurity.AuthorizedFulcrum, False, oSecurity.AuthorizedMoneyZone, False,
                              oSecurity.AuthorizedTradeScope, oSecurity.AuthorizedDalveDex, oSecurity.AuthorizedETFTrader, oSecurity.AuthorizedOptionsModule, oSecurity.AuthorizedDynamicTarget,
                              oSecurity.AuthorizedPrivoTra, oSecurity.AuthorizedTradeEqualizer, False, goGlobals.DalrizaInternal)
    End Sub

    ''' <summary>The program's self-tests: the test classes of the libraries by ProgID.</summary>
    Private Function TestProgIDs() As String()
        Return New String() {"VTVotingEngine110.CTesting", "CyraLia.CTesting", "VTPatternEngine110.CTesting"}
    End Function

    Private Sub RegisterMainWindow()
        Dim oMain As IWindowInfo = moUI.GetIWindowInfo()
        If oMain Is Nothing Then Exit Sub
        oMain.WindowID = MAIN_WINDOW
    End Sub

#Region "The charts"
    ''' <summary>The chart windows by id.</summary>
    Friend ReadOnly Property Windows() As Dictionary(Of Short, CChartWindow)
        Get
            Return mcolWindows
        End Get
    End Property

    ''' <summary>The chart the user worked with last (Nothing when no chart is open).</summary>
    Friend ReadOnly Property ActiveChart() As CChartWindow
        Get
            Return moActive
        End Get
    End Property

    ''' <summary>
    ''' The profile's charts as they were left (the Charts section of its settings), else one chart
    ''' of the profile's first symbol.
    ''' </summary>
    Friend Sub OpenProfileCharts()
        Dim nCharts As Integer = goProfileIni.LoadData(INI_SECT_CHARTS, "Count", 0)
        Dim tSymbol As tSymbol
        For nChart As Integer = 1 To nCharts
            Dim sSymbol As String = goProfileIni.LoadData(INI_SECT_CHARTS, "Symbol" & nChart, "")
            If Len(sSymbol) > 0 AndAlso ResolveSymbol(sSymbol, tSymbol) Then
                Dim oWindow As CChartWindow = OpenChart(tSymbol, CType(goProfileIni.LoadData(INI_SECT_CHARTS, "Periodicity" & nChart, CInt(enuPeriodicity.enuPeriodDaily)), enuPeriodicity),
                          CShort(goProfileIni.LoadData(INI_SECT_CHARTS, "Compression" & nChart, 1)))
                ' The chart's template as it was left: a template of the manager, or its own (custom) one.
                Dim sTemplate As String = goProfileIni.LoadData(INI_SECT_CHARTS, "Template" & nChart, "")
                Dim oTemplate As CyraLia.CChartTemplate = Nothing
                If String.Compare(sTemplate, "Custom", True) = 0 Then
                    oTemplate = moLaunch.moChartTemplateMgr.CreateCustomTemplate(goProfile.ProfileDatabase, "ChartTemplate" & nChart)
                ElseIf Len(sTemplate) > 0 Then
                    oTemplate = moLaunch.moChartTemplateMgr.GetTemplate(sTemplate, False)
                End If
                If Not oTemplate Is Nothing Then
                    oWindow.Chart.Template = oTemplate
                    oWindow.Chart.ApplyTemplate(True, True, CyraLia.CChartTemplate.enuTemplateUpdate.enuAll)
                End If
            End If
        Next
        If mcolWindows.Count = 0 Then
            Dim atSymbols() As tSymbol = Nothing
            If goWorld.GetAllSymbols(atSymbols) > 0 Then OpenChart(atSymbols(0), goGlobals.MainPeriodicity, goGlobals.MainCompression)
        End If
    End Sub

    ''' <summary>The open charts are kept in the profile's settings for the next start.</summary>
    Private Sub SaveProfileCharts()
        If goProfileIni Is Nothing Then Exit Sub
        Dim nChart As Integer
        For Each oWindow As CChartWindow In mcolWindows.Values
            If Len(oWindow.Symbol.sSymbol) = 0 Then Continue For
            nChart += 1
            goProfileIni.SaveData(INI_SECT_CHARTS, "Symbol" & nChart, oWindow.Symbol.sSymbol)
            goProfileIni.SaveData(INI_SECT_CHARTS, "Periodicity" & nChart, CInt(oWindow.Periodicity))
            goProfileIni.SaveData(INI_SECT_CHARTS, "Compression" & nChart, CInt(oWindow.Compression))
            Dim oTemplate As CyraLia.CChartTemplate = oWindow.Chart.Template
            If oTemplate Is Nothing Then Continue For
            goProfileIni.SaveData(INI_SECT_CHARTS, "Template" & nChart, oTemplate.Name)
            If oTemplate.Custom Then oTemplate.SaveEx(New CIni(goProfile.ProfileDatabase, "ChartTemplate" & nChart))
        Next
        goProfileIni.SaveData(INI_SECT_CHARTS, "Count", nChart)
    End Sub

    ''' <summary>
    ''' The symbol as the profile (its symbol list) or the symbols database knows it: its country,
    ''' exchange, type and name.
    ''' </summary>
    Friend Function ResolveSymbol(ByVal sSymbol As String, ByRef tSymbol As tSymbol) As Boolean
        Dim sBase As String = String.Empty, sName As String = String.Empty, sCountry As String = String.Empty
        Dim sExchange As String = String.Empty, sGroup As String = String.Empty, nType As enuSymbolType
        tSymbol = New tSymbol
        sSymbol = UCase(Trim(sSymbol))
        If Len(sSymbol) = 0 Then Return False
        If goWorld.FindSymbolEx(sSymbol, sBase, sName, sCountry, sExchange, sGroup, nType) Then
            With tSymbol
                .sSymbol = sSymbol : .sDisplaySymbol = sSymbol : .sName = sName : .sCountry = sCountry
                .sExchange = sExchange : .sGroup = sGroup : .nSymbolType = nType
            End With
            Return True
        End If
        Dim tDPSymbol As tSymbol
        Return CType(moLaunch, IOTProcessCallback).ResolveSymbolEx(sSymbol, "", "", enuSymbolType.enuSymbolTypeInvalid, tDPSymbol, tSymbol)
    End Function

    ''' <summary>A new chart window showing the symbol.</summary>
    Friend Function OpenChart(ByVal tSymbol As tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As CChartWindow
        Dim nWindowID As Short = mnNextWindowID
        mnNextWindowID += 1S
        Dim oWindowInfo As IWindowInfo = moUI.CreateDirectXForm(nWindowID, tSymbol.sSymbol)
        Dim oWindow As New CChartWindow(nWindowID, oWindowInfo)
        ' A new chart shows the default template (the manager's, kept in its file).
        Dim oTemplate As CyraLia.CChartTemplate = CyraLia.CChartTemplateMgr.GetChartTemplate()
        If Not oTemplate Is Nothing Then oWindow.Chart.Template = oTemplate
        oWindow.Chart.ApplyTemplate(False, True, CyraLia.CChartTemplate.enuTemplateUpdate.enuAll)
        CType(oWindow.Chart, IGalmeLia).SetMenuEvent(Me)
        mcolWindows(nWindowID) = oWindow
        oWindow.Attach(oWindowInfo.Handle)
        moActive = oWindow
        ShowSymbol(oWindow, tSymbol, nPeriodicity, nCompression)
        If moUI.mnuViewPatternsFeatureChecked Then oWindow.Chart.ShowPatterns(True)
        Return oWindow
    End Function

    ''' <summary>The chart shows the symbol from its data source (the profile's, else the data settings').</summary>
    Friend Sub ShowSymbol(ByVal oWindow As CChartWindow, ByVal tSymbol As tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sDataSource As String = String.Empty, sDataPath As String = String.Empty
        CType(goWorld, CWorld).GetDataSource(tSymbol.sSymbol, sDataSource, sDataPath)
        oWindow.ShowSymbol(tSymbol, sDataSource, sDataPath, nPeriodicity, nCompression)
        If TypeOf oWindow.Window Is Form Then CType(oWindow.Window, Form).Text = oWindow.Chart.GetTitle()
    End Sub

    Friend Sub CloseChart(ByVal oWindow As CChartWindow)
        mcolWindows.Remove(oWindow.WindowID)
        If moActive Is oWindow Then moActive = mcolWindows.Values.FirstOrDefault()
        oWindow.Close()
        If TypeOf oWindow.Window Is Form Then moUI.CloseForm(oWindow.Window) Else oWindow.Window.Close()
    End Sub

    Private Function WindowOf(ByVal nWindowID As Short) As CChartWindow
        Dim oWindow As CChartWindow = Nothing
        mcolWindows.TryGetValue(nWindowID, oWindow)
        Return oWindow
    End Function
#End Region

#Region "Status, closing and the self-tests"
    Public ReadOnly Property GetgoGlobals() As Object Implements IVTMDIMain.GetgoGlobals
        Get
            Return goGlobals
        End Get
    End Property

    Public Sub VTStatus(ByRef bInitialized As Boolean, ByRef bExiting As Boolean) Implements IVTMDIMain.VTStatus
        bInitialized = mbInitialized
        bExiting = mbExiting OrElse goGlobals.gbExit
    End Sub

    ''' <summary>
    ''' Closes the program: the charts are kept for the next start, the data server and the
    ''' libraries let go, and the main window closes (File Exit and the outside callers) or the
    ''' application ends at once (the other methods).
    ''' </summary>
    Public Sub CloseVT(ByVal nMethod As enumShutdownMethod) Implements IVTMDIMain.CloseVT
        Dim sNative As String = String.Empty
        Try
            If mbExiting Then Exit Sub
            mbExiting = True
            Log("Closing ({0})", nMethod.ToString())
            moUI.EnableTimers(False)
            SaveProfileCharts()
            For Each oWindow As CChartWindow In mcolWindows.Values.ToList()
                oWindow.Close()
            Next
            mcolWindows.Clear()
            If Not goBrokerManager Is Nothing Then goBrokerManager.Shutdown()
            DisconnectOmniVest()
            If Not modMain.goDataServer Is Nothing Then modMain.goDataServer.CloseConnection()
            ' The OmniData library the start initialized: its thread pool's monitor thread would keep the process alive.
            Call New QuariVex.CNSDataLib().Terminate()
            goGlobals.gbExit = True
            If nMethod = enumShutdownMethod.enuFileExit OrElse nMethod = enumShutdownMethod.enuExitOT Then
                moUI.CloseMe()
            Else
                moUI.KillTheApp()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>
    ''' The short self-test: the libraries are up (the indicators and strategy blocks listed, the
    ''' templates, the trade periods), a chart opens with the bars of a symbol of the profile, and
    ''' no error was logged meanwhile.
    ''' </summary>
    Public Function RunSmokeTest(ByRef sDiagnosticMsg As String, ByRef fTotalRunTime As Single) As Boolean Implements IVTMDIMain.RunSmokeTest
        Dim dStart As Date = Now
        Dim oFailed As New List(Of String)
        ResetError()
        If VTVotingEngine110.modSDK.gcolAllIndicators Is Nothing OrElse VTVotingEngine110.modSDK.gcolAllIndicators.Count = 0 Then oFailed.Add("no indicators loaded")
        If goTradePeriodMgr Is Nothing OrElse goTradePeriodMgr.DefaultTP(enuPeriodicity.enuPeriodDaily, 1) Is Nothing Then oFailed.Add("no trade periods")
        If goChartTemplateManager Is Nothing Then oFailed.Add("no chart templates")
        Dim atSymbols() As tSymbol = Nothing
        If goWorld.GetAllSymbols(atSymbols) = 0 Then
            oFailed.Add("the profile has no symbols")
        Else
            Dim oWindow As CChartWindow = OpenChart(atSymbols(0), enuPeriodicity.enuPeriodDaily, 1)
            WaitForBars(oWindow, 30)
            If oWindow.NumBars = 0 Then oFailed.Add("no bars for " & atSymbols(0).sSymbol)
            CloseChart(oWindow)
        End If
        If ErrorOccurred() Then oFailed.Add("errors were logged")
        fTotalRunTime = CSng(Now.Subtract(dStart).TotalSeconds)
        sDiagnosticMsg = If(oFailed.Count = 0, "Smoke test passed", "Smoke test failed: " & String.Join("; ", oFailed))
        Log(sDiagnosticMsg)
        Return oFailed.Count = 0
    End Function

    ''' <summary>
    ''' The full self-test: the smoke test, then the libraries' own tests (the settings file, the
    ''' strategy blocks, the chart options, the patterns' properties); the failures' culprits are
    ''' named by the test that failed.
    ''' </summary>
    Public Function RunFullTest(ByRef sDiagnosticMsg As String, ByRef fTotalRunTime As Single, ByRef sCulpritsEmails As String) As Boolean Implements IVTMDIMain.RunFullTest
        Dim dStart As Date = Now
        Dim bPassed As Boolean = RunSmokeTest(sDiagnosticMsg, fTotalRunTime)
        Dim oCulprits As New List(Of String)
        If Not bPassed Then oCulprits.Add("Smoke")
        Dim nTests, nFailed As Integer
        Dim sResults As String = String.Empty
        Dim oVoting As New VTVotingEngine110.CTesting
        oVoting.TestINI(False, nTests, nFailed)
        If nFailed > 0 Then oCulprits.Add("Settings file") : nFailed = 0
        oVoting.TestStrategyBlocks(False, nTests, nFailed, sResults)
        If nFailed > 0 Then oCulprits.Add("Strategy blocks") : nFailed = 0
        Dim oCharts As New CyraLia.CTesting
        oCharts.TestChartOptions(False, nTests, nFailed, "Default")
        If nFailed > 0 Then oCulprits.Add("Chart options") : nFailed = 0
        Dim oPatterns As New VTPatternEngine110.CTesting
        oPatterns.TestPatternProperties(0, False, nTests, nFailed)
        If nFailed > 0 Then oCulprits.Add("Patterns") : nFailed = 0
        fTotalRunTime = CSng(Now.Subtract(dStart).TotalSeconds)
        sCulpritsEmails = String.Join(";", oCulprits)
        sDiagnosticMsg = If(oCulprits.Count = 0, "Full test passed: " & nTests & " tests", "Full test failed: " & sCulpritsEmails)
        Log(sDiagnosticMsg)
        Return oCulprits.Count = 0
    End Function

    ''' <summary>Lets the window's events run until the chart has bars or the time is up.</summary>
    Friend Sub WaitForBars(ByVal oWindow As CChartWindow, ByVal nSeconds As Integer)
        Dim dUntil As Date = Now.AddSeconds(nSeconds)
        Do While oWindow.NumBars = 0 AndAlso Now < dUntil
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        oWindow.RenderIfDirty()
    End Sub

    ''' <summary>The main window loaded: the settings of the last session are applied (window 0's surface).</summary>
    Public Sub FormLoad() Implements IVTMDIMain.FormLoad
        RegisterMainWindow()
    End Sub

    ''' <summary>The error log goes to the log server named in the product INI ([WEB] LogServer).</summary>
    Public Sub SubmitLogs() Implements IVTMDIMain.SubmitLogs
        CType(moLaunch, IOTProcessCallback).SubmitLogs()
    End Sub

    Public Function FormatSubscriptionsInfo() As String Implements IVTMDIMain.FormatSubscriptionsInfo
        Return CType(moLaunch, IOTProcessCallback).FormatSubscriptionsInfo()
    End Function
#End Region

#Region "The windows' events"
    ''' <summary>A window's handle was made: its chart's surface goes on it.</summary>
    Public Sub HandleCreated(ByVal nWindowID As Short, ByVal hWnd As Integer) Implements IVTMDIMain.HandleCreated
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If Not oWindow Is Nothing Then oWindow.Attach(hWnd)
    End Sub

    ''' <summary>The windows are drawn again (after a move that left parts of them uncovered).</summary>
    Public Sub PreventShadows(ByVal bRender As Boolean) Implements IVTMDIMain.PreventShadows
        For Each oWindow As CChartWindow In mcolWindows.Values
            If bRender Then oWindow.Render() Else oWindow.Window.Refresh()
        Next
    End Sub

    ''' <summary>A window paints: the charts that changed are drawn anew.</summary>
    Public Sub PresentDirectX() Implements IVTMDIMain.PresentDirectX
        For Each oWindow As CChartWindow In mcolWindows.Values.ToList()
            oWindow.RenderIfDirty()
        Next
    End Sub

    ''' <summary>The screen's settings changed: every chart is drawn at the new size.</summary>
    Public Sub DisplayChanged() Implements IVTMDIMain.DisplayChanged
        For Each oWindow As CChartWindow In mcolWindows.Values
            oWindow.Resize()
        Next
    End Sub

    Public Sub FormMove(ByVal nWindowID As Short) Implements IVTMDIMain.FormMove
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If Not oWindow Is Nothing Then oWindow.Window.Refresh()
    End Sub

    Public Sub FormResize(ByVal nWindowID As Short) Implements IVTMDIMain.FormResize
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If Not oWindow Is Nothing Then oWindow.Resize()
    End Sub

    Public Sub FormDblClick(ByVal nWindowID As Short) Implements IVTMDIMain.FormDblClick
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If Not oWindow Is Nothing Then oWindow.DoubleClick()
    End Sub

    ''' <summary>A button pressed on a chart: the chart takes it (a drawing tool, a selection, its menu).</summary>
    Public Sub FormMouseDown(ByVal nWindowID As Short, ByRef nButton As Short, ByRef nShift As Short, ByRef fX As Single, ByRef fY As Single) Implements IVTMDIMain.FormMouseDown
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If oWindow Is Nothing Then Exit Sub
        SetActive(oWindow)
        oWindow.MouseDown(nButton, nShift, fX, fY)
    End Sub

    Public Sub FormMouseMove(ByVal nWindowID As Short, ByRef nButton As Short, ByRef nShift As Short, ByRef fX As Single, ByRef fY As Single) Implements IVTMDIMain.FormMouseMove
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If Not oWindow Is Nothing Then oWindow.MouseMove(nButton, nShift, fX, fY)
    End Sub

    Public Sub FormMouseUp(ByVal nWindowID As Short, ByRef nButton As Short, ByRef nShift As Short, ByRef fX As Single, ByRef fY As Single) Implements IVTMDIMain.FormMouseUp
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If Not oWindow Is Nothing Then oWindow.MouseUp(nButton, nShift, fX, fY)
        ' The right button on the main window's own surface, where the world showed its chart
        ' book: the chart book's menu (what acts on a page only while the page exists).
        If nWindowID = MAIN_WINDOW AndAlso nButton = enuMouseButtons.enuRightButton Then PopupChartBook()
    End Sub

    Public Sub FormMouseWheel(ByVal nWindowID As Short, ByVal nButton As Short, ByVal nShift As Short, ByVal nDelta As Integer, ByVal fX As Single, ByVal fY As Single) Implements IVTMDIMain.FormMouseWheel
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If Not oWindow Is Nothing Then oWindow.MouseWheel(nShift, nDelta, fX, fY)
    End Sub

    ''' <summary>The mouse left a chart: its crosshairs go (a move outside the chart's area).</summary>
    Public Sub FormMouseLeave(ByVal nWindowID As Short) Implements IVTMDIMain.FormMouseLeave
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If Not oWindow Is Nothing Then oWindow.MouseMove(0, 0, -1, -1)
    End Sub

    ''' <summary>Keys on a chart go to it (Delete removes the selected drawing); Escape ends a drawing tool.</summary>
    Public Sub FormKeyDown(ByVal nWindowID As Short, ByRef nKeyAscii As Short, ByRef nShift As Short) Implements IVTMDIMain.FormKeyDown
        Dim oWindow As CChartWindow = WindowOf(nWindowID)
        If oWindow Is Nothing Then Exit Sub
        If nKeyAscii = Keys.Escape Then
            DrawCommand(enuDrawCommand.enuDrawPointer)
        ElseIf oWindow.KeyDown(nKeyAscii, nShift) Then
            nKeyAscii = 0
        End If
    End Sub

    ''' <summary>
    ''' Typing on a chart starts a symbol: the key goes to the main window's symbol box, where
    ''' Enter charts it.
    ''' </summary>
    Public Sub FormKeyPress(ByVal nWindowID As Short, ByRef nKeyAscii As Short) Implements IVTMDIMain.FormKeyPress
        If nKeyAscii < 32 OrElse nKeyAscii > 126 Then Exit Sub
        If Not moUI.txtSymbolVisible Then Exit Sub
        If nWindowID <> MAIN_WINDOW Then moUI.txtSymbolText = String.Empty
        moUI.txtSymbolKeyPress(nKeyAscii)
        nKeyAscii = 0
    End Sub

    Private Sub SetActive(ByVal oWindow As CChartWindow)
        If moActive Is oWindow Then Exit Sub
        moActive = oWindow
        CType(moLaunch, IOTProcessCallback).SetActiveChart(oWindow.Chart)
    End Sub
#End Region

#Region "The symbol box"
    ''' <summary>Enter in the symbol box: the active chart shows the symbol (a new chart when none is open).</summary>
    Public Sub txtSymbolKeyPress(ByVal sSymbol As String) Implements IVTMDIMain.txtSymbolKeyPress
        ReplaceChart(sSymbol, False, True)
    End Sub

    ''' <summary>
    ''' The active chart shows the symbol. Unknown symbols are refused; with bRequireInProfile only
    ''' the profile's symbols are charted, with bAddIfNotInProfile another one joins the profile.
    ''' </summary>
    Public Sub ReplaceChart(ByVal sSymbol As String, ByVal bRequireInProfile As Boolean, ByVal bAddIfNotInProfile As Boolean) Implements IVTMDIMain.ReplaceChart
        Dim sNative As String = String.Empty
        Try
            Dim tSymbol As tSymbol
            Dim sBase As String = String.Empty, sName As String = String.Empty, sCountry As String = String.Empty
            Dim sExchange As String = String.Empty, sGroup As String = String.Empty, nType As enuSymbolType
            Dim bInProfile As Boolean = goWorld.FindSymbolEx(UCase(Trim(sSymbol)), sBase, sName, sCountry, sExchange, sGroup, nType)
            If bRequireInProfile AndAlso Not bInProfile Then
                MsgBox(TL("The symbol %1 is not in the profile.", sSymbol), MsgBoxStyle.Information)
                Exit Sub
            End If
            If Not ResolveSymbol(sSymbol, tSymbol) Then
                MsgBox(TL("The symbol %1 is unknown.", sSymbol), MsgBoxStyle.Information)
                Exit Sub
            End If
            If Not bInProfile AndAlso bAddIfNotInProfile Then
                CType(goWorld, CWorld).AddToProfile(tSymbol)
            End If
            If moActive Is Nothing Then
                OpenChart(tSymbol, goGlobals.MainPeriodicity, goGlobals.MainCompression)
            Else
                ShowSymbol(moActive, tSymbol, moActive.Periodicity, moActive.Compression)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub
#End Region

#Region "Timers"
    ''' <summary>The charts whose data or drawings changed are drawn anew.</summary>
    Public Sub tmrRenderTimer() Implements IVTMDIMain.tmrRenderTimer
        PresentDirectX()
    End Sub

    ''' <summary>The data server checks its requests for time-outs; the progress shown is brought up to date.</summary>
    Public Sub tmrAnimationTimer() Implements IVTMDIMain.tmrAnimationTimer
        If Not modMain.goDataServer Is Nothing Then modMain.goDataServer.CheckTimeouts()
        If mbPlayback Then StepPlayback()
    End Sub

    ''' <summary>One queued symbol is processed: its data downloaded or reloaded, its analysis run.</summary>
    Public Sub tmrProcessSymbolTimer() Implements IVTMDIMain.tmrProcessSymbolTimer
        If mcolSymbolCommands.Count = 0 Then Exit Sub
        ProcessSymbolCommand(mcolSymbolCommands.Dequeue())
    End Sub

    ''' <summary>The commands the process layer queued run, in order.</summary>
    Public Sub tmrProcessCmdsTimer() Implements IVTMDIMain.tmrProcessCmdsTimer
        moLaunch.ProcessDataItems()
        Do While mcolCommands.Count > 0
            Dim oCommand As KeyValuePair(Of enuCommandId, Object) = mcolCommands.Dequeue()
            RunCommand(oCommand.Key, oCommand.Value)
        Loop
    End Sub

    ''' <summary>
    ''' Every so many minutes (Options: AutoEOD, UpdateEODQuotes), as Edit > Data Settings offers it
    ''' with OmniData's batch download: the batch's daily files of its symbol types (the settings'
    ''' omniData_cbBatchDownload, -1 for all) are downloaded, then the profile's symbols' data is
    ''' reloaded from them.
    ''' </summary>
    Public Sub tmrEODUpdateTimer() Implements IVTMDIMain.tmrEODUpdateTimer
        If Not goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_OPTIONS, "AutoEOD", True) Then Exit Sub
        Dim nMinutes As Integer = goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_OPTIONS, "UpdateEODQuotes", 5)
        If Now < mdLastEODUpdate.AddMinutes(nMinutes) Then Exit Sub
        mdLastEODUpdate = Now
        Dim nType As enuSymbolType = CType(goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_DATA, "omniData_cbBatchDownload", CInt(enuSymbolType.enuSymbolTypeStock)), enuSymbolType)
        Dim anTypes() As enuSymbolType = If(nType = -1, New enuSymbolType() {enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeFund}, New enuSymbolType() {nType})
        goOmniDataBatchDownload.DownloadBatch(goMainWindow.Handle, False, anTypes, anTypes.Length, True, True, False, Nothing, Nothing)
        modMain.goDataServer.ReloadAllData(False, False)
    End Sub

    ''' <summary>
    ''' The EOD timer runs while the data settings choose OmniData's batch download and its
    ''' automatic download; the downloads sign in with the settings' user when they change.
    ''' </summary>
    Friend Sub StartEODUpdate()
        Dim bBatch As Boolean = moLaunch.GetDefaultDataSource() = "OmniData"
        If bBatch AndAlso mbInitialized Then moLaunch.SignInOmniData()
        moUI.tmrEODUpdateEnabled = bBatch AndAlso goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_OPTIONS, "AutoEOD", True)
    End Sub

    ''' <summary>The running self-test goes on with its next step (the test timer's tag names it).</summary>
    Public Sub tmrTestingTimer() Implements IVTMDIMain.tmrTestingTimer
        Dim sStep As String = moUI.tmrTestingTag
        moUI.tmrTestingEnabled = False
        If Len(sStep) = 0 Then Exit Sub
        moUI.tmrTestingTag = String.Empty
        RunTestStep(sStep)
    End Sub
#End Region

#Region "The queues"
    Friend Sub QueueCommand(ByVal nCommand As enuCommandId, ByVal vtData As Object)
        mcolCommands.Enqueue(New KeyValuePair(Of enuCommandId, Object)(nCommand, vtData))
        moUI.tmrProcessCmdsEnabled = True
    End Sub

    Friend Sub QueueSymbol(ByVal tSymbol As tSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nCommand As enuSymbolCommand, Optional ByVal nPass As enuNeuralNetworkPass = enuNeuralNetworkPass.enuAnalyze)
        mcolSymbolCommands.Enqueue(New CSymbolCommand With {.tSymbol = tSymbol, .nPeriodicity = nPeriodicity, .nCompression = nCompression, .nCommand = nCommand, .nPass = nPass})
        moUI.tmrProcessSymbolEnabled = True
    End Sub

    Friend ReadOnly Property QueuedSymbols() As Integer
        Get
            Return mcolSymbolCommands.Count
        End Get
    End Property

    Friend Sub ClearSymbolQueue()
        mcolSymbolCommands.Clear()
    End Sub

    ''' <summary>The symbol's easy setup squares in the main timeframe (of its best strategy), as its analysis left them.</summary>
    Friend Function SetupData(ByVal sSymbol As String) As String
        Dim oAnalysis As CAnalyze = Nothing
        Return If(mcolAnalyses.TryGetValue(sSymbol, oAnalysis), oAnalysis.SetupData("", goGlobals.MainPeriodicity, goGlobals.MainCompression), String.Empty)
    End Function

    Friend Sub ReleaseAnalyses()
        For Each oAnalysis As CAnalyze In mcolAnalyses.Values
            modMain.goAnalyzeServer.FreeReference(oAnalysis, Nothing)
        Next
        mcolAnalyses.Clear()
    End Sub

    ''' <summary>
    ''' A queued symbol: its data downloaded (forced or when missing) and reloaded; charted
    ''' symbols only when asked so; its analysis run (the strategies, with the back-test when forced), its
    ''' easy setup's squares worked out;
    ''' the charts showing it take the new bars.
    ''' </summary>
    Private Sub ProcessSymbolCommand(ByVal oCommand As CSymbolCommand)
        Dim sNative As String = String.Empty
        Try
            With oCommand.tSymbol
                Dim oCharts As List(Of CChartWindow) = mcolWindows.Values.Where(Function(w) String.Compare(w.Symbol.sSymbol, .sSymbol, True) = 0).ToList()
                If (oCommand.nCommand And enuSymbolCommand.enuSymbolOnlyProcessIfExistingAsChart) <> 0 AndAlso oCharts.Count = 0 Then Exit Sub
                If (oCommand.nCommand And (enuSymbolCommand.enuSymbolDownloadDataForced Or enuSymbolCommand.enuSymbolDownloadDataOnDemand)) <> 0 Then
                    If Not goOmniDataBatchDownload Is Nothing Then goOmniDataBatchDownload.DownloadSymbol(.sSymbol, .sCountry, .sExchange, .nSymbolType)
                    Dim oData As CRTData = modMain.goDataServer.GetReference(.sSymbol, .sCountry, .sExchange, .nSymbolType, Nothing)
                    If Not oData Is Nothing Then
                        oData.ReloadData(False, False)
                        modMain.goDataServer.FreeReference(oData, Nothing)
                    End If
                End If
                If (oCommand.nCommand And (enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolCalculateEasyColumns)) <> 0 Then
                    Dim oAnalysis As CAnalyze = modMain.goAnalyzeServer.GetReference(.sSymbol, .sCountry, .sExchange, .nSymbolType, Nothing)
                    If Not oAnalysis Is Nothing Then
                        Try
                            ' The stored bars of a symbol no chart shows are loaded first, as a chart loads them
                            ' (the intraday ones too where the profile analyses an intraday timeframe).
                            Dim bIntraday As Boolean = Enumerable.Range(0, goVote.NumPeriods).Any(Function(n) goVote.Period(n).Analyze AndAlso CPeriod.IsIntradayPeriodicity(goVote.Period(n).Periodicity))
                            Dim oData As CRTData = modMain.goDataServer.GetReference(.sSymbol, .sCountry, .sExchange, .nSymbolType, Nothing)
                            If Not oData Is Nothing Then oData.RequestAllMissingData(False, 0, True, bIntraday) : modMain.goDataServer.FreeReference(oData, Nothing)
                            If (oCommand.nCommand And enuSymbolCommand.enuSymbolAnalyze) <> 0 Then oAnalysis.RunAnalysis(False, (oCommand.nCommand And enuSymbolCommand.enuSymbolAnalyzeForceBT) <> 0, oCommand.nPass, False)
                            ' The focus list's setup column: the squares of the symbol's easy setup on its last bars.
                            If (oCommand.nCommand And enuSymbolCommand.enuSymbolCalculateEasyColumns) <> 0 Then oAnalysis.RunEasySetupColumns(True) : FocusList.DataChanged(.sSymbol)
                        Catch
                            ' A failed analysis (a symbol the open profile no longer holds) keeps no reference.
                            modMain.goAnalyzeServer.FreeReference(oAnalysis, Nothing)
                            Throw
                        End Try
                        If mcolAnalyses.ContainsKey(.sSymbol) Then modMain.goAnalyzeServer.FreeReference(oAnalysis, Nothing) Else mcolAnalyses(.sSymbol) = oAnalysis
                    End If
                End If
                For Each oWindow As CChartWindow In oCharts
                    oWindow.Rebind()
                Next
            End With
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    ''' <summary>A command the process layer asked for.</summary>
    Private Sub RunCommand(ByVal nCommand As enuCommandId, ByVal vtData As Object)
        Dim sNative As String = String.Empty
        Try
            Select Case nCommand
                Case enuCommandId.enuExit
                    CloseVT(enumShutdownMethod.enuExitOT)
                Case enuCommandId.enuOpenProfile, enuCommandId.enuSelectProfile
                    mnuFileOpenProfileClick(CStr(vtData))
                Case enuCommandId.enuCloseProfile
                    CloseAllCharts()
                Case enuCommandId.enuNewProfile
                    mnuFileNewClick(CStr(vtData))
                Case enuCommandId.enuImportProfile
                    mnuFileImportBrowseClick(CStr(vtData))
                Case enuCommandId.enuMDI_ViewDataSettings
                    mnuEditDataSettingsClick()
                Case enuCommandId.enuMDI_ViewBrokerageSettings
                    mnuEditBrokerSettingsClick()
                Case enuCommandId.enuProfile_EditStrategy
                    EditStrategy(CStr(vtData))
                Case enuCommandId.enuViewTODOList, enuCommandId.enuContinueTODOList
                    mnuEditToDoListClick()
                Case enuCommandId.enuViewPatternSettings
                    mnuEditPatternsClick()
                Case enuCommandId.enuFL_EditSymbols, enuCommandId.enuFL_ConfigureFL
                    mnuEditSymbolListClick()
                Case enuCommandId.enuMenuReloadData, enuCommandId.enuReloadAllData
                    mnuPopupReloadAllDataClick()
                Case enuCommandId.enuSymbolReloadData
                    mnuPopupReloadClick()
                Case enuCommandId.enuUpdateAllSessions, enuCommandId.enuSymbolUpdateAllSessions
                    modMain.goDataServer.UpdateAllSessions(goGlobals.AllSessions)
                Case enuCommandId.enuUpdatePortfolio
                    If Not goBrokerManager Is Nothing Then goBrokerManager.UpdatePortfolio()
                Case enuCommandId.enuMDI_PrintReports
                    mnuPrintReportsClick()
                Case enuCommandId.enuDataPeriods_Update, enuCommandId.enuTimeframesToVote
                    goProfile.LoadPeriods(True)
                    moLaunch.LoadTimeframes()
                Case enuCommandId.enuCallFreeKeepGetReferences
                    modMain.goDataServer.KeepFreeReferences()
                Case enuCommandId.enuViewOptionChain
                    mnuPopupViewOptionChainClick()
                Case Else
                    Log("Command not run here: {0}", nCommand.ToString())
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, True)
        End Try
    End Sub

    Friend Sub CloseAllCharts()
        For Each oWindow As CChartWindow In mcolWindows.Values.ToList()
            CloseChart(oWindow)
        Next
    End Sub
#End Region

End Class
