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
    ''' <summary>The chart template manager the charting part's start hands back.</summary>
    Friend moTemplates As CyraLia.CChartTemplateMgr
    Friend ReadOnly moGlobals As New CProcessGlobals

    Private ReadOnly msOut As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out"))

    Private Sub CopyFromProgram(ByVal sRelative As String)
        Dim sTo As String = Path.Combine(msDir, sRelative)
        Directory.CreateDirectory(Path.GetDirectoryName(sTo))
        File.Copy(Path.Combine(msOut, sRelative), sTo, True)
    End Sub

    Friend Function NewFolder(ByVal ParamArray aoPeriods() As CPeriod) As String
        msDir = Path.Combine(Path.GetTempPath(), "cyralia-" & Guid.NewGuid().ToString("N"))
        For Each sFile As String In {"Database/ExchangeInfo.otd", "Database/VTWeb.INI", "Dlls/Vendors.otd", "Dlls/VTIndicators110.dll", "Lists/US/Symbols32.vtd",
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
        oProfile.SetProfileIni(New CIni(oProfile.ProfileDatabase, "Ini"))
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
        ' The program's process callbacks (the main window in the program).
        goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make()
        ' The charting part as the program starts it, and its chart templates (ChartTemplates\:
        ' the default one the build ships).
        Dim oTemplates As CyraLia.CChartTemplateMgr = Nothing
        Call New CyraLia.CCoreLib().InitCore(oVotingEngine, oPatterns, oTemplates)
        oTemplates.Initialize(Nothing)
        moTemplates = oTemplates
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

    ''' <summary>A control of a form by its name (the forms keep their controls to themselves).</summary>
    Friend Function Ctl(Of T As Control)(ByVal oParent As Control, ByVal sName As String) As T
        Dim aoFound() As Control = oParent.Controls.Find(sName, True)
        If aoFound.Length > 0 Then Return CType(aoFound(0), T)
        ' A form laid out in code names no controls: a button by its caption (cmdOK is "&OK").
        Return All(Of T)(oParent).First(Function(c) c.Text.Replace("&", "").StartsWith(sName.Substring(3), StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The n-th control of type T of a form laid out in code (in the order it adds them).</summary>
    Friend Function Nth(Of T As Control)(ByVal oParent As Control, ByVal n As Integer) As T
        Return All(Of T)(oParent).ElementAt(n)
    End Function

    Private Function All(Of T As Control)(ByVal oParent As Control) As IEnumerable(Of T)
        Return oParent.Controls.Cast(Of Control)().SelectMany(Function(c) If(TypeOf c Is T, {CType(c, T)}, New T() {}).Concat(All(Of T)(c)))
    End Function

    ''' <summary>Runs oAct on the first open form of the class sForm once it is shown (a form the part keeps to itself).</summary>
    Friend Sub WhenShown(ByVal sForm As String, ByVal oAct As Action(Of Form))
        WhenShown(Of Form)(Sub(f) oAct(f), sForm)
    End Sub

    ''' <summary>Runs oAct on the first open form of type T once it is shown (for the modal dialogs the code opens).</summary>
    Friend Sub WhenShown(Of T As Form)(ByVal oAct As Action(Of T), Optional ByVal sForm As String = Nothing)
        Dim oTimer As New Timer With {.Interval = 50}
        Dim nTicks As Integer
        AddHandler oTimer.Tick, Sub()
                                    nTicks += 1
                                    For Each oForm As Form In Application.OpenForms
                                        If TypeOf oForm Is T AndAlso (sForm Is Nothing OrElse oForm.GetType().Name = sForm) AndAlso oForm.Visible Then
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
