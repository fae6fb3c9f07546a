Imports System.IO
Imports VTProcess110

' The data server, the template manager and the other globals are the program's single instances.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own for a test, set up as the program's start sets up what the charts
''' and the option forms use: the error log and busy cursor, the globals and the settings file
''' (VelmeVik.otd), the exchanges' trade periods, the profile, the process layer with its data
''' server, the voting engine's indicator list (Dlls\VTIndicators110.dll), the script IDE, and the
''' chart template manager over ChartTemplates\ (its Default.vtd as the build ships it).
''' </summary>
Friend Module CyraLiaFolder
    Friend msDir As String
    Friend ReadOnly moGlobals As New CProcessGlobals

    Private ReadOnly msOut As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))

    Private Sub CopyFromProgram(ByVal sRelative As String)
        Dim sTo As String = Path.Combine(msDir, sRelative)
        Directory.CreateDirectory(Path.GetDirectoryName(sTo))
        File.Copy(Path.Combine(msOut, sRelative), sTo, True)
    End Sub

    Friend Function NewFolder(ByVal ParamArray aoPeriods() As CPeriod) As String
        msDir = Path.Combine(Path.GetTempPath(), "cyralia-" & Guid.NewGuid().ToString("N"))
        For Each sFile As String In {"Database/ExchangeInfo.otd", "Database/VTWeb.ini", "Dlls/Vendors.otd", "Dlls/VTIndicators110.dll", "Lists/US/Symbols32.vtd",
                                     "Bitmaps/VelmeVik.ico", "Bitmaps/SplashScreen110TKE.bmp", "Textures/AlertGraph.bmp", "ChartTemplates/Default.vtd",
                                     "Database/Assistants.otd", "Patterns.otd"}
            CopyFromProgram(sFile)
        Next
        Directory.CreateDirectory(Path.Combine(msDir, "VBA", "QuickIndicators"))
        modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "CyraLia.log", oBusy, oBusy)
        ' Errors are logged, not shown (a message box would wait for a user); the tests read the log.
        modOTError.SilentReport = True
        goGlobals = New CGlobals
        goGlobals.Utility = New CUtility
        goGlobals.goIni = New CIni(Path.Combine(msDir, "VelmeVik.otd"), "Ini")
        goGlobals.gdbSymbols = modUtility.goDBEngine().OpenDatabase(Path.Combine(msDir, "Lists", "US", "Symbols32.vtd"))
        Dim oTradePeriodMgr As New VTExchangeMgr110.CTradePeriodMgr
        oTradePeriodMgr.DefaultCountry = "US"
        oTradePeriodMgr.DefaultExchange = "NASDAQ"
        oTradePeriodMgr.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oTradePeriodMgr
        goEventProcessingManager = New CEventProcessingManager
        Directory.CreateDirectory(Path.Combine(msDir, "PROFILES"))
        Dim oProfile As New CProfile
        oProfile.Name = "Stocks"
        moGlobals.goProfile = oProfile
        goProfileIni = New CIni(oProfile.ProfileDatabase, "Ini")
        goGlobals.gdbProfile = modUtility.goDBEngine().OpenDatabase(oProfile.ProfileDatabase)
        Call New CProcessLib().Init()
        Call New QuariVex.CNSDataLib().Initialize(msDir, msDir, New CDPMgr, New VTIndi110.CIndicatorLib, Nothing)
        moGlobals.goDataServer = New CDataServer
        For Each oPeriod As CPeriod In aoPeriods
            VTProcess110.modMain.goDataServer.AddPCToLoad(oPeriod, False)
        Next
        ' The voting engine with the indicators the chart options list and the template's plots
        ' are made from, the script IDE, and the pattern manager the charts ask about patterns.
        Dim oVotingEngine As New VTVotingEngine110.CVotingEngineLib
        oVotingEngine.InitError(msDir, "CyraLia.log")
        oVotingEngine.Initialize()
        VTVotingEngine110.modSDK.InitializeIndicators(msDir, New SortedList)
        VTLanguage110._modIndicators._Initialize(New VTIndi110.CIndicatorLib)
        Dim oIDE As New VTVBA110.CIDE()
        Dim oPatterns As New VTPatternEngine110.CPatternManager
        oPatterns.Initialize()
        oPatterns.LoadSettings(Path.Combine(msDir, "Stocks.otp"))
        oPatterns.WaitLoadSettingsDeferred()
        ' The strategies (none) and the brokers (none), as the start makes them.
        moGlobals.goVote = New VTVotingEngine110.CStrategyManager
        goBrokerManager = MadeObject(Of IBrokerManager).Make()
        ' The charting part as the program starts it, and its chart templates (ChartTemplates\:
        ' the default one the build ships).
        Dim oTemplates As CyraLia.CChartTemplateMgr = Nothing
        Call New CyraLia.CCoreLib().InitCore(oVotingEngine, oPatterns, oTemplates)
        oTemplates.Initialize(Nothing)
        Return msDir
    End Function

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "CyraLia.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    ''' <summary>The errors the program logged (its "Error n: ..." lines).</summary>
    Friend Function LoggedErrors() As String
        Return String.Join(vbLf, ErrorLog().Split(ControlChars.Lf).Where(Function(s) Text.RegularExpressions.Regex.IsMatch(s, "Error -?\d+:")))
    End Function

    ''' <summary>A click of the user on a control (a check box toggles, then reports Click).</summary>
    Friend Sub UserClick(ByVal oControl As Control)
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oControl, New Object() {EventArgs.Empty})
    End Sub

    ''' <summary>Runs oAct on the first open form of type T once it is shown (for the modal dialogs the code opens).</summary>
    Friend Sub WhenShown(Of T As Form)(ByVal oAct As Action(Of T))
        Dim oTimer As New Timer With {.Interval = 50}
        Dim nTicks As Integer
        AddHandler oTimer.Tick, Sub()
                                    nTicks += 1
                                    For Each oForm As Form In Application.OpenForms
                                        If TypeOf oForm Is T AndAlso oForm.Visible Then
                                            oTimer.Stop()
                                            oTimer.Dispose()
                                            oAct(CType(oForm, T))
                                            Exit Sub
                                        End If
                                    Next
                                    If nTicks > 200 Then oTimer.Stop()
                                End Sub
        oTimer.Start()
    End Sub
End Module
