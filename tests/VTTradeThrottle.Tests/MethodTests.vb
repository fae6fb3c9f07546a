Imports System.IO
Imports VTTradeThrottle110
Imports VTVotingEngine110

Public Class MethodTests

    Private Shared Function Symbol(ByVal sSymbol As String, ByVal sGroup As String) As tSymbol
        Dim tSymbol As New tSymbol
        tSymbol.sSymbol = sSymbol : tSymbol.sDisplaySymbol = sSymbol : tSymbol.sGroup = sGroup
        tSymbol.sCountry = "US" : tSymbol.sExchange = "NYSE" : tSymbol.nSymbolType = enuSymbolType.enuSymbolTypeStock
        Return tSymbol
    End Function

    ''' <summary>
    ''' The program's utility as the methods ask it: the focus list's long symbols (with their
    ''' groups) and no short ones.
    ''' </summary>
    Private Shared Function MadeUtility(ByVal ParamArray atSymbols() As tSymbol) As IOTUtility
        Return MadeObject(Of IOTUtility).Make("GetCurrentPC", New Func(Of Object(), Object)(
            Function(aoArgs)
                aoArgs(0) = enuPeriodicity.enuPeriodDaily
                aoArgs(1) = 1S
                Return Nothing
            End Function), "GetCurrentSignalsAndPatterns", New Func(Of Object(), Object)(
            Function(aoArgs)
                aoArgs(0) = atSymbols
                aoArgs(1) = New enuSignals(atSymbols.Length - 1) {}
                aoArgs(2) = New enuPatternDirection(atSymbols.Length - 1) {}
                aoArgs(3) = New String(atSymbols.Length - 1) {}
                aoArgs(4) = New tSymbol() {}
                Return Nothing
            End Function))
    End Function

    ''' <summary>A method as the program starts it: its window opened on the focus list.</summary>
    Private Shared Function Started(Of TForm As Form)(ByVal oMethod As CPrivoTraMethodBase, ByVal ParamArray atSymbols() As tSymbol) As TForm
        Return Started(Of TForm)(oMethod, MadeObject(Of IDataManager).Make(), atSymbols)
    End Function

    Private Shared Function Started(Of TForm As Form)(ByVal oMethod As CPrivoTraMethodBase, ByVal oDataManager As IDataManager, ByVal ParamArray atSymbols() As tSymbol) As TForm
        modUtilityMain.goMainWindow = MadeObject(Of IWindowInfo).Make()
        VTProcess110.modMain.goUserInterface = MadeObject(Of IVTUserInterface).Make()
        oMethod.Initialize(MadeUtility(atSymbols), oDataManager, Today, False)
        Return OpenForm(Of TForm)()
    End Function

    ''' <summary>
    ''' The voting engine's loader (the program's start) lists the methods of
    ''' Dlls\VTTradeThrottle110.dll that the licence allows, by name, hands their names to the main
    ''' window, and creates a method by its name. Nobody is licensed for the PrivoTra library
    ''' (267) or the trade equalizer's (262): only the throttle itself (0) is listed.
    ''' </summary>
    <Fact>
    Public Sub TheLoaderListsTheLicensedMethodsAndCreatesThemByName()
        NewFolder()
        Dim asShown() As String = Nothing
        modUtilityMain.goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make("UpdatePrivoTraUI", New Func(Of Object(), Object)(Function(a) As Object
                                                                                                                                    asShown = CType(a(0), String())
                                                                                                                                    Return Nothing
                                                                                                                                End Function))
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "Throttle.log")
        oLib.Initialize()
        modSDK.InitializePrivoTraMethods(msDir, New SortedList)

        Assert.Equal({"Throttle"}, modSDK.gcolAllPrivoTraMethods.Keys.Cast(Of String)().ToArray())
        Assert.Equal("VTTradeThrottle110.CTradeThrottle", CStr(modSDK.gcolAllPrivoTraMethods("Throttle")))
        Assert.Equal({"Throttle"}, asShown)
        Dim oMethod As CPrivoTraMethodBase = CVotingEngineLib.CreatePrivoTraMethodObject("VTTradeThrottle110.CTradeThrottle")
        Assert.Equal("Throttle", oMethod.Name)
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' Multi Group Balancing buys the symbols of each tab's group (a group name or its "name ..."
    ''' sub-groups) with that tab's Max % of equity; a group the focus list lacks is an error.
    ''' </summary>
    <Fact>
    Public Sub MultiGroupBalancingBuysTheTabsGroupWithItsShare()
        NewFolder()
        Dim oMethod As New CThrottle_MultiGroupBalancing
        Dim oForm As frmMultiGroupBalancing = Started(Of frmMultiGroupBalancing)(oMethod, Symbol("AAPL", "Tech Large"), Symbol("XOM", "Energy"), Symbol("MSFT", "Tech"), Symbol("TECHX", "Technology"))
        Ctl(Of TextBox)(oForm, "txtGroup1_Group").Text = "Tech"
        Ctl(Of TextBox)(oForm, "txtGroup1_MaxBP").Text = "40"
        Ctl(Of TextBox)(oForm, "txtGroup2_Group").Text = "Gold"

        Dim colTrades As New List(Of TypeThrottleTrade), sDebug As String = "", sError As String = ""
        Assert.True(oMethod.GetSymbolsToTrade(0, colTrades, sDebug, sError), sError & LoggedErrors())
        Assert.Equal({"AAPL", "MSFT"}, colTrades.Select(Function(t) t.oSymbol.sSymbol).ToArray())
        Assert.True(colTrades.All(Function(t) t.bLong))
        Assert.Equal(0.4F, oMethod.MaxPercentToInvest(0))

        Assert.False(oMethod.GetSymbolsToTrade(1, New List(Of TypeThrottleTrade), sDebug, sError))
        Assert.Equal("Group 'Gold' not found, or no symbols in group.", sError)
        oForm.Close()
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' Sector: a sector with "Fixed %" takes that share of equity; one with "% of Available" takes
    ''' its share of what the sector before it left: 40 fixed, then 50 of the 60 left (0.3), then
    ''' 50 of the 70 sector 2 left (0.35). Ctrl+D puts the shown sector back to its defaults.
    ''' </summary>
    <Fact>
    Public Sub SectorSharesTheEquitySectorBySectorAndResets()
        NewFolder()
        Dim oMethod As New CThrottle_SectorSelector
        Dim oForm As frmSectorSelector = Started(Of frmSectorSelector)(oMethod, Symbol("XLK", "Tech"))
        Ctl(Of RadioButton)(oForm, "optGroup1_MaxEquity").Checked = True
        Ctl(Of TextBox)(oForm, "txtGroup1_MaxBP").Text = "40"
        For Each n As Integer In {2, 3}
            Ctl(Of RadioButton)(oForm, "optGroup" & n & "_HedgeSector").Checked = True
            Ctl(Of TextBox)(oForm, "txtGroup" & n & "_HedgeAllocation").Text = "50"
        Next
        Assert.Equal(0.4F, oMethod.MaxPercentToInvest(0), 5)
        Assert.Equal(0.3F, oMethod.MaxPercentToInvest(1), 5)
        Assert.Equal(0.35F, oMethod.MaxPercentToInvest(2), 5)

        Ctl(Of TabControl)(oForm, "tabControl").SelectedIndex = 1
        Ctl(Of TextBox)(oForm, "txtGroup2_MS_ETFSelector").Text = "RSI(14)"
        GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oForm, {New KeyEventArgs(Keys.Control Or Keys.D)})
        Assert.Equal("", Ctl(Of TextBox)(oForm, "txtGroup2_MS_ETFSelector").Text)
        Assert.Equal("0", Ctl(Of TextBox)(oForm, "txtGroup2_MaxBP").Text)
        Assert.True(Ctl(Of RadioButton)(oForm, "optGroup2_MaxEquity").Checked)
        Assert.Equal("40", Ctl(Of TextBox)(oForm, "txtGroup1_MaxBP").Text)
        oForm.Close()
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' Timing and Safety keeps the focus list's symbols whose formulas reach their thresholds: the
    ''' timing formula "Close" (the voting engine's indicator) at 25 keeps AAA (50) and drops CCC
    ''' (20); blank formulas pass.
    ''' </summary>
    <Fact>
    Public Sub TimingAndSafetyKeepsTheSymbolsWhoseFormulasReachTheirThresholds()
        NewFolder()
        WithFormulas()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("AAA", 48, 50)
        oMarket.AddStock("CCC", 19, 20)
        Dim oMethod As New CThrottle_TimingAndSafety
        Dim oForm As frmTimingAndSafety = Started(Of frmTimingAndSafety)(oMethod, oMarket.DataManager, Symbol("AAA", ""), Symbol("CCC", ""))
        Ctl(Of TextBox)(oForm, "txtVBATiming").Text = "Close"
        Ctl(Of HScrollBar)(oForm, "hscTiming").Value = 25

        Dim colTrades As New List(Of TypeThrottleTrade), sDebug As String = "", sError As String = ""
        Assert.True(oMethod.GetSymbolsToTrade(0, colTrades, sDebug, sError), sError & LoggedErrors())
        Assert.Equal({"AAA"}, colTrades.Select(Function(t) t.oSymbol.sSymbol).ToArray())
        Assert.Contains("CCC (Fail) Timing: 20 Fail", sDebug)
        oForm.Close()
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' The voting engine as the program's start leaves it for the methods' formulas: its indicators
    ''' (Dlls\VTIndicators110.dll) created by name; and the program's symbol lookup, which knows
    ''' every symbol as a stock of NYSE.
    ''' </summary>
    Private Shared Sub WithFormulas()
        Dim oLib As New CVotingEngineLib
        oLib.InitError(msDir, "Throttle.log")
        oLib.Initialize()
        modSDK.InitializeIndicators(msDir, New SortedList)
        ZenveLor.modMain.goIVotingEngineLib = oLib
        modUtilityMain.goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make("ResolveSymbolEx", New Func(Of Object(), Object)(Function(a)
                                                                                                                                  a(5) = Symbol(CStr(a(0)), "")
                                                                                                                                  a(4) = a(5)
                                                                                                                                  Return True
                                                                                                                              End Function))
    End Sub

    ''' <summary>
    ''' StrongETFs ranks the listed funds by the formula ("Close": XLK 50, XLE 30, XLF 20) and buys
    ''' the focus list's symbols of the groups of the strongest two.
    ''' </summary>
    <Fact>
    Public Sub StrongETFsBuysTheGroupsOfTheStrongestFunds()
        NewFolder()
        WithFormulas()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("XLK", 48, 50)
        oMarket.AddStock("XLE", 31, 30)
        oMarket.AddStock("XLF", 19, 20)
        Dim oMethod As New CThrottle_StrongETFs
        Dim oForm As frmStrongETFs = Started(Of frmStrongETFs)(oMethod, oMarket.DataManager, Symbol("JPM", "XLF"), Symbol("XOM", "XLE"), Symbol("AAPL", "XLK"))
        Ctl(Of RadioButton)(oForm, "optMultiETFs").Checked = True
        Ctl(Of TextBox)(oForm, "txtMultiETFs").Text = "XLF, XLK, XLE"
        Ctl(Of TextBox)(oForm, "txtMaxETFs").Text = "2"
        Ctl(Of TextBox)(oForm, "txtETFSelector").Text = "Close"

        Dim colTrades As New List(Of TypeThrottleTrade), sDebug As String = "", sError As String = ""
        Assert.True(oMethod.GetSymbolsToTrade(0, colTrades, sDebug, sError), sError & LoggedErrors())
        Assert.Equal({"AAPL", "XOM"}, colTrades.Select(Function(t) t.oSymbol.sSymbol).ToArray())
        Assert.True(colTrades.All(Function(t) t.bLong))
        oForm.Close()
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' Two funds tied on a score of thousands (XLK and XLE both close at 5000) both rank ahead of
    ''' XLF (20), so the groups of both are bought.
    ''' </summary>
    <Fact>
    Public Sub StrongETFsRanksFundsTiedOnALargeScore()
        NewFolder()
        WithFormulas()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("XLK", 4900, 5000)
        oMarket.AddStock("XLE", 4900, 5000)
        oMarket.AddStock("XLF", 19, 20)
        Dim oMethod As New CThrottle_StrongETFs
        Dim oForm As frmStrongETFs = Started(Of frmStrongETFs)(oMethod, oMarket.DataManager, Symbol("JPM", "XLF"), Symbol("XOM", "XLE"), Symbol("AAPL", "XLK"))
        Ctl(Of RadioButton)(oForm, "optMultiETFs").Checked = True
        Ctl(Of TextBox)(oForm, "txtMultiETFs").Text = "XLF, XLK, XLE"
        Ctl(Of TextBox)(oForm, "txtMaxETFs").Text = "2"
        Ctl(Of TextBox)(oForm, "txtETFSelector").Text = "Close"

        Dim colTrades As New List(Of TypeThrottleTrade), sDebug As String = "", sError As String = ""
        Assert.True(oMethod.GetSymbolsToTrade(0, colTrades, sDebug, sError), sError & LoggedErrors())
        Assert.Equal({"AAPL", "XOM"}, colTrades.Select(Function(t) t.oSymbol.sSymbol).OrderBy(Function(s) s).ToArray())
        oForm.Close()
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' Mean Strength scores each group by its symbols' mean formula value (a blank formula counts
    ''' 0 of the three): "ES Tech" (60 and 30) 15, "NQ" (30) 10; it trades the contract each group's
    ''' first word names, strongest first, as many as Max Symbols allows.
    ''' </summary>
    <Fact>
    Public Sub MeanStrengthTradesTheStrongestGroupsContract()
        NewFolder()
        WithFormulas()
        Dim oMarket As New CMadeMarket
        oMarket.AddStock("AAA", 59, 60)
        oMarket.AddStock("BBB", 31, 30)
        oMarket.AddStock("CCC", 29, 30)
        Dim oMethod As New CThrottle_MeanStrength
        Dim oForm As frmMeanStrength = Started(Of frmMeanStrength)(oMethod, oMarket.DataManager, Symbol("AAA", "ES Tech"), Symbol("BBB", "ES Tech"), Symbol("CCC", "NQ"))
        Ctl(Of TextBox)(oForm, "txtVBATiming").Text = "Close"
        Ctl(Of TextBox)(oForm, "txtMaxSymbols").Text = "1"

        Dim colTrades As New List(Of TypeThrottleTrade), sDebug As String = "", sError As String = ""
        Assert.True(oMethod.GetSymbolsToTrade(0, colTrades, sDebug, sError), sError & LoggedErrors())
        Assert.Equal({"ES"}, colTrades.Select(Function(t) t.oSymbol.sSymbol).ToArray())
        Assert.Equal("ES: 15" & vbNewLine & "NQ: 10" & vbNewLine, sDebug)
        oForm.Close()
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
