Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTPatternEngine110

''' <summary>
''' The pattern manager as the program runs it for a user whom the licence grants no pattern
''' product: the basic patterns of CyvoVio, the databases the build ships, a profile's results and
''' settings. Run under Xvfb.
''' </summary>
Public Class PatternEngineTests

    Private Shared Function Bars(ByVal ParamArray afOHLC() As Single) As Single()()
        Dim aaf(afOHLC.Length \ 4 - 1)() As Single
        For i As Integer = 0 To aaf.Length - 1
            aaf(i) = New Single() {afOHLC(4 * i), afOHLC(4 * i + 1), afOHLC(4 * i + 2), afOHLC(4 * i + 3)}
        Next
        Return aaf
    End Function

    ''' <summary>
    ''' The engulfing series of the pattern tests (one bar a day from 1 January 2020): closes fall a
    ''' box a bar to 13 and then rise; bar 7 engulfs the falling bar 6 (with bar 8, three outside
    ''' up), and bar 11 engulfs the rising bar 10.
    ''' </summary>
    Private Shared Function EngulfingSymbol() As CMadeSymbol
        Return New CMadeSymbol(Bars(20, 20.5, 18.5, 19, 19, 19.5, 17.5, 18, 18, 18.5, 16.5, 17, 17, 17.5, 15.5, 16,
                                    16, 16.5, 14.5, 15, 15, 15.5, 13.5, 14, 14.5, 14.8, 12.8, 13, 12.5, 15.2, 12.2, 15,
                                    15, 16, 14.5, 15.5, 15.5, 17, 15.2, 16.8, 16.8, 17.5, 16.6, 17.4, 17.6, 17.8, 16.3, 16.5))
    End Function

    ''' <summary>
    ''' With the candlesticks enabled, the analysis stores the three candle patterns of the series
    ''' under the symbol and reports the latest, the bearish engulfing at bar 11, as the symbol's
    ''' pattern: one star, as a key without classification statistics rates.
    ''' </summary>
    <Fact>
    Public Sub PatternsAreFoundForASymbol()
        NewFolder()
        SaveSetting("Patterns_Candlesticks", "Enabled", True)
        SaveSetting("Patterns", "RightEdge", 20)
        Dim oMgr As CPatternManager = StartManager()
        Dim oInfo As New CPatternInfo

        oMgr.AnalyzePatterns("Stocks", EngulfingSymbol(), Nothing, oInfo)

        Assert.Equal("Engulfing Lines", oInfo.FinalPattern(enuPatternPower.enuPatternPower1))
        Assert.Equal(New Date(2020, 1, 12), oInfo.FinalDate(enuPatternPower.enuPatternPower1))
        Assert.Equal(enuPatternDirection.enuShortCurrent, oInfo.FinalDirection(enuPatternPower.enuPatternPower1))
        Assert.Equal(enuPatternPower.enuPatternPower1, oInfo.FinalStrength(enuPatternPower.enuPatternPower1))
        Assert.Equal("", oInfo.FinalPattern(enuPatternPower.enuPatternPower2))
        Dim asSymbol() As String = Nothing, adEnd() As Date = Nothing
        Assert.Equal(2, oMgr.GetPatternExamples("Engulfing Lines", enuPatternPower.enuPatternPower1, enuPeriodicity.enuPeriodDaily, 1, asSymbol, Nothing, Nothing, Nothing, Nothing, adEnd, Nothing))
        Assert.Equal({"MADE", "MADE"}, asSymbol)
        Assert.Equal({New Date(2020, 1, 8), New Date(2020, 1, 12)}, adEnd)
        Assert.Equal(1, oMgr.GetPatternExamples("Three Outside Up", enuPatternPower.enuPatternPower1, enuPeriodicity.enuPeriodDaily, 1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>
    ''' A custom pattern (a gap pattern of the CPR-M library under a name of its own, with its own
    ''' minimum gap) is saved with the settings when the settings dialog closes, and read back
    ''' from them when the profile's settings load again.
    ''' </summary>
    <Fact>
    Public Sub CustomPatternIsSavedAndReadBack()
        NewFolder()
        Dim oMgr As CPatternManager = StartManager()
        Dim oCustom As New VTPatternsThree110.CPatternGap3 With {.Custom = True, .CustomName = "Wide Gaps"}
        Dim fDefault As Single = oCustom.ParameterValue(0)
        oCustom.ParameterValue(0) = fDefault + 2
        Assert.True(oMgr.AddCustomPattern("VTPatternsThree110.CPatternGap3", oCustom))

        WhenShown("frmPatternsNoPRCM", Sub(f) Find(Of Button)(f, "cmdClose").PerformClick())
        oMgr.EditSettings(enuPeriodicity.enuPeriodDaily, 1, Nothing, Nothing, False, False, Nothing)
        Assert.Null(moShownError)
        oCustom.ParameterValue(0) = fDefault
        oMgr.LoadSettings(msSettings)

        Dim tCustom As CPatternSettings = oMgr.GetPatternInfo().Single(Function(t) t.bCustom)
        Assert.IsType(Of VTPatternsThree110.CPatternGap3)(tCustom.Pattern)
        Assert.NotSame(oCustom, tCustom.Pattern)
        Assert.Equal("Wide Gaps", tCustom.Pattern.CustomName)
        Assert.Equal(fDefault + 2, CType(tCustom.Pattern, CPlottableBase).ParameterValue(0))
        Assert.Equal("Wide Gaps", New CIni(msSettings, "CustomPatterns").LoadData("Pattern", "VTPatternsThree110.CPatternGap3", ""))
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>
    ''' Analysed again on a single bar, where the candlesticks find nothing, the symbol keeps none of
    ''' the patterns the first analysis stored.
    ''' </summary>
    <Fact>
    Public Sub ReanalysisWithoutPatternsDropsTheStoredOnes()
        NewFolder()
        SaveSetting("Patterns_Candlesticks", "Enabled", True)
        Dim oMgr As CPatternManager = StartManager()
        oMgr.AnalyzePatterns("Stocks", EngulfingSymbol(), Nothing, New CPatternInfo)
        Assert.Equal(2, oMgr.GetPatternExamples("Engulfing Lines", enuPatternPower.enuPatternPower1, enuPeriodicity.enuPeriodDaily, 1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        oMgr.AnalyzePatterns("Stocks", New CMadeSymbol(Bars(20, 20.5, 18.5, 19)), Nothing, New CPatternInfo)

        Assert.Equal(0, oMgr.GetPatternExamples("Engulfing Lines", enuPatternPower.enuPatternPower1, enuPeriodicity.enuPeriodDaily, 1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Assert.Equal("", ErrorLog())
    End Sub

    ''' <summary>
    ''' A long trade from the close of bar 1 (10) to the close of bar 4 (12) earns 20%, over three
    ''' bars of the exchange's 260 trading days a year an APR of 20 * 260 / 3, and its worst
    ''' drawdown is the low of 9 at bar 2, 10% under the entry; a short trade over the same bars
    ''' loses as much, and its worst drawdown is the high of 12.5 at bar 4, 25% over the entry.
    ''' </summary>
    <Fact>
    Public Sub ProfitStatisticsOfATrade()
        NewFolder()
        Dim oDP As New CMadeSymbol(Bars(10, 10.5, 9.5, 10, 10, 10.2, 9.8, 10, 10, 10.5, 9, 10.2, 10.2, 11, 10, 10.8, 10.8, 12.5, 10.5, 12))
        Dim tLong As New CPatternManager.TypePatternExitData With {.nEntryRec = 1, .nExitRec = 4}
        tLong.CalculateProfitStats(10, 12, 1, 4, oDP, modSignals.enuSigSign.enuLong)
        Dim tShort As New CPatternManager.TypePatternExitData With {.nEntryRec = 1, .nExitRec = 4}
        tShort.CalculateProfitStats(10, 12, 1, 4, oDP, modSignals.enuSigSign.enuShort)

        Assert.Equal(20, tLong.fProfit, 3)
        Assert.Equal(1733.33, tLong.fAPR, 2)
        Assert.Equal(10, tLong.fWDD, 3)
        Assert.Equal(-20, tShort.fProfit, 3)
        Assert.Equal(-1733.33, tShort.fAPR, 2)
        Assert.Equal(25, tShort.fWDD, 3)
        Assert.Equal("", ErrorLog())
    End Sub

    Private Shared Function Enabled(ByVal tPattern As CPatternSettings) As Boolean
        Return CBool(GetType(CPatternSettings).GetField("bEnabled", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(tPattern))
    End Function

    Private Shared Function Invoke(ByVal oForm As Form, ByVal sMethod As String, ByVal aoArgs() As Object) As Object
        Return oForm.GetType().GetMethod(sMethod, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(oForm, aoArgs)
    End Function

    ''' <summary>
    ''' The patterns dialog opens on the manager's settings; turning a pattern off in its grid and
    ''' setting the right edge to 30 bars come back to the caller, and closing it saves its grid
    ''' and window to the profile's settings.
    ''' </summary>
    <Fact>
    Public Sub PatternsDialogOpensAndSaves()
        NewFolder()
        SaveSetting("Patterns_Candlesticks", "Enabled", True)
        Dim atPatterns() As CPatternSettings = StartManager().GetPatternInfo()
        Dim nCandles As Integer = Array.FindIndex(atPatterns, Function(t) t.Pattern.Name = "Candlesticks")
        Assert.True(Enabled(atPatterns(nCandles)))
        Dim oForm As Form = CType(Activator.CreateInstance(GetType(CPatternManager).Assembly.GetType("VTPatternEngine110.frmPatterns")), Form)
        Invoke(oForm, "Initialize", {msSettings, atPatterns, CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityAll,
                                     CPatternPlotManager.enuPatternVisibility.enuPatternVisibilityRightEdge, 250, 20, enuTerm.enuTermNone, False, 0, False, False, False})

        WhenShown("frmPatterns", Sub(f)
                                     Dim tdbPatterns As DataGridView = Find(Of DataGridView)(f, "tdbPatterns")
                                     Dim oRow As DataGridViewRow = tdbPatterns.Rows.Cast(Of DataGridViewRow).Single(Function(r) CStr(r.Cells("Pattern").Value) = "Candlesticks")
                                     oRow.Cells("Enabled").Value = False
                                     Find(Of TextBox)(f, "txtRightEdge").Text = "30"
                                     Find(Of Button)(f, "cmdClose").PerformClick()
                                 End Sub)
        oForm.ShowDialog()
        Assert.Null(moShownError)

        Dim aoSettings() As Object = {Nothing, Nothing, 0, 0, Nothing, False, 0, False, False, False}
        Invoke(oForm, "GetDisplaySettings", aoSettings)
        Assert.Equal(30, aoSettings(3))
        Assert.False(Enabled(atPatterns(nCandles)))
        Dim oIni As New CIni(msSettings, "Ini")
        Assert.NotEqual("", oIni.LoadData("Grids", "frmPatterns.tdbPatterns", ""))
        Assert.Equal(oForm.Width, oIni.LoadData("frmPatterns", "Width", 0))
        Assert.Equal("", ErrorLog())
    End Sub

End Class
