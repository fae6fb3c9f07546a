Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Edit > Timeframes and Edit > Transform keep what the user edits; a script compiled in the IDE
''' joins the charts' indicators; the To Do list's Reports show the strategy's report.
''' </summary>
Public Class EditTimeframesTransformScriptsReportsTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StrategiesToDoListTests.BackToDefault()
    End Sub

    ''' <summary>The menu command's window gets the action (which closes it).</summary>
    Private Shared Sub Shown(ByVal sForm As String, ByVal sItem As String, ByVal oAction As Action(Of Form))
        StrategiesToDoListTests.WithWindows(New Dictionary(Of String, Action(Of Form)) From {{sForm, oAction}}, Sub() Item(sItem).PerformClick())
    End Sub

    <Fact>
    Public Sub TimeframesEditedAreKeptInTheProfile()
        StrategiesToDoListTests.OpenExample()
        ' The 4 minute timeframe removed.
        Shown("frmTimeframes", "mnuEditVotePCs", Sub(oForm)
                                                     Dim oGrid As DataGridView = oForm.Controls.OfType(Of DataGridView)().Single()
                                                     oGrid.Rows.Remove(oGrid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(1).Value) = "4"))
                                                     oForm.AcceptButton.PerformClick()
                                                 End Sub)
        Dim rs As DAO.Recordset = goGlobals.gdbProfile.OpenRecordset("SELECT [Periodicity], [Compression] FROM [PeriodSettings]")
        Dim asKept As New List(Of String)
        Do While Not rs.EOF
            asKept.Add(rs.Fields(0).Value & "/" & rs.Fields(1).Value)
            rs.MoveNext()
        Loop
        rs.Close()
        Assert.Equal({"1/1", "2/1"}, asKept.ToArray())
        Dim nShown As Integer
        Shown("frmTimeframes", "mnuEditVotePCs", Sub(oForm)
                                                     nShown = oForm.Controls.OfType(Of DataGridView)().Single().Rows.Count
                                                     oForm.Close()
                                                 End Sub)
        Assert.Equal(2, nShown)
    End Sub

    <Fact>
    Public Sub TransformSettingsAreKept()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Shown("frmEditTransform", "mnuEditTransform", Sub(oForm)
                                                          CType(Ctl(oForm, "cmbHeight"), ComboBox).SelectedItem = "VTMeasure110.CMeasureVolumeChange"
                                                          CType(Ctl(oForm, "chkCalculateMaximum"), CheckBox).Checked = True
                                                          CType(Ctl(oForm, "cmdOK"), Button).PerformClick()
                                                      End Sub)
        Dim sFile As String = Path.Combine(msDir, "Transformations", VTProcess110.modMain.goTransform.TransformationName & ".ini")
        Assert.Equal("CMeasureVolumeChange", CIni.LoadStringFromIni(sFile, "Transform", "Height", ""))
        ' The transform read back from what was kept shows them.
        VTProcess110.modMain.goTransform.LoadTransform()
        Dim sHeight As String = Nothing, bMaximum As Boolean
        Shown("frmEditTransform", "mnuEditTransform", Sub(oForm)
                                                          sHeight = CStr(CType(Ctl(oForm, "cmbHeight"), ComboBox).SelectedItem)
                                                          bMaximum = CType(Ctl(oForm, "chkCalculateMaximum"), CheckBox).Checked
                                                          oForm.Close()
                                                      End Sub)
        Assert.Equal("VTMeasure110.CMeasureVolumeChange", sHeight)
        Assert.True(bMaximum)
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    ''' <summary>The IDE (behind the PRO licence: reached here as the program reaches it) compiles an indicator script, which joins the lists as the scripts do under that licence.</summary>
    <Fact>
    Public Sub CompiledScriptIndicatorIsOfferedOnTheCharts()
        Program.Main()
        Directory.CreateDirectory(Path.Combine(msDir, "VBA", "Indicators"))
        File.WriteAllText(Path.Combine(msDir, "VBA", "Indicators", "Spread.txt"), "#Indicator" & vbCrLf & "Return High - Low" & vbCrLf)
        Dim sErrors As String = Nothing
        Assert.True(VTVBA110.CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Date.MinValue, sErrors), sErrors)
        CType(goIVotingEngineLib, VTVotingEngine110.CVotingEngineLib).AddUserScripts()
        Dim asIndicators() As String = Nothing
        Shown("frmChartOptions", "mnuEditChartOptions", Sub(oForm)
                                                            asIndicators = CType(Ctl(oForm, "tdbIndicators"), DataGridView).Rows.Cast(Of DataGridViewRow)().SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.Value))).ToArray()
                                                            oForm.Close()
                                                        End Sub)
        Assert.Contains("Spread", asIndicators)
    End Sub

    ''' <summary>
    ''' Without the PRO licence (refused here) Chart Options' Save As, whose copy compiles all the
    ''' user's scripts, offers none of them: a script laid out before it is not among the charts'
    ''' indicators.
    ''' </summary>
    <Fact>
    Public Sub WithoutThePROLicenceSaveAsOffersNoUserScript()
        Program.Main()
        Dim sScript As String = Path.Combine(msDir, "VBA", "Indicators", "SavedRange.txt")
        File.WriteAllText(sScript, "#Indicator" & vbCrLf & "Return High - Low" & vbCrLf)
        Dim oMgr As CyraLia.CChartTemplateMgr = CType(goChartTemplateManager, CyraLia.CChartTemplateMgr)
        Dim asBefore() As String = VTVotingEngine110.modSDK.gcolAllIndicators.Keys.Cast(Of String)().ToArray()
        Try
            oMgr.Duplicate(oMgr.GetTemplate("Default", False), "Unlicensed")
            Assert.NotNull(oMgr.GetTemplate("Unlicensed", False))
            Assert.Equal(asBefore, VTVotingEngine110.modSDK.gcolAllIndicators.Keys.Cast(Of String)().ToArray())
        Finally
            oMgr.Delete("Unlicensed")
            File.Delete(sScript)
        End Try
    End Sub

    ''' <summary>
    ''' Behind the PRO licence (the IDE's compile, the scripts joining the lists): a script indicator
    ''' ticked in a template's Chart Options is in the template read again from its file, as the
    ''' start reads the templates once the scripts are compiled; a chart of the template draws it,
    ''' and the template saved again keeps it.
    ''' </summary>
    <Fact>
    Public Sub ATickedScriptIndicatorIsKeptInItsTemplateAndDrawn()
        Program.Main()
        Directory.CreateDirectory(Path.Combine(msDir, "VBA", "Indicators"))
        File.WriteAllText(Path.Combine(msDir, "VBA", "Indicators", "BarRange.txt"), "#Indicator" & vbCrLf & "Return High - Low" & vbCrLf)
        Dim sErrors As String = Nothing
        Assert.True(VTVBA110.CIDE.GetInstance().Compile(enuVBACompileProject.enuCompileGlobal, "", False, False, False, True, Date.MinValue, sErrors), sErrors)
        CType(goIVotingEngineLib, VTVotingEngine110.CVotingEngineLib).AddUserScripts()
        Dim oMgr As CyraLia.CChartTemplateMgr = CType(goChartTemplateManager, CyraLia.CChartTemplateMgr)
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Try
            Dim oTemplate As CyraLia.CChartTemplate = ChartPlotsStopsTargetsTests.EditedCopy(oWindow, "Scripted", "tabIndicators", Sub(oForm)
                                                                                                                               Dim oGrid As DataGridView = CType(Ctl(oForm, "tdbIndicators"), DataGridView)
                                                                                                                               Dim dtIndicators As DataTable = CType(oGrid.DataSource, DataTable)
                                                                                                                               oGrid.Rows(dtIndicators.Rows.IndexOf(dtIndicators.Select("Indicator = 'BarRange'")(0))).Cells("Enabled").Value = True
                                                                                                                           End Sub)
            Dim oLoaded As New CyraLia.CChartTemplate(oTemplate.Path, "Scripted", "Ini", False)
            Dim oChart As CyraLia.CChart = ChartMouseTests.Chart(oWindow)
            oChart.Template = oLoaded
            oChart.ApplyTemplate(True, True, CyraLia.CChartTemplate.enuTemplateUpdate.enuAll)
            Dim oPlot As IOTSystemPlotEx = CType(ChartMouseTests.Member(oChart, "mcolPlots"), IEnumerable).Cast(Of IOTSystemPlotEx)().Single(Function(p) p.ProgID = "VBAIndicator.BarRange")
            ' Its line: each bar's range.
            Dim afDrawn() As Single = CType(ChartMouseTests.Member(oPlot.GetGraph(1), "mafValue"), Single())
            Dim nStart As Integer = CInt(ChartMouseTests.Member(oPlot.GetGraph(1), "mnStartRec"))
            Dim oDP As CNSDPBase = CType(oChart.DP, CNSDPBase)
            Assert.True(afDrawn.Length > 100)
            Assert.All(Enumerable.Range(0, afDrawn.Length), Sub(i) Assert.Equal(oDP.High(nStart + i) - oDP.Low(nStart + i), afDrawn(i), 3))
            ' Saved again, it stays in the file.
            oLoaded.Save()
            Dim oPlots As New CyraLia.CPlotTemplateCollectionCore
            Call New CyraLia.CChartTemplate(oTemplate.Path, "Scripted", "Ini", False).GetPlots(oPlots)
            Assert.Contains("VBAIndicator.BarRange", Enumerable.Range(0, oPlots.Count).Select(Function(i) oPlots.Item(i).ProgID))
        Finally
            ChartMouseTests.CloseChart(oWindow)
            oMgr.Delete("Scripted")
        End Try
    End Sub

    ''' <summary>
    ''' The To Do list's Reports (the process layer's print setup): the report setup opens on the
    ''' strategy's performance summary, whose view shows the analysis' trades.
    ''' </summary>
    <Fact>
    Public Sub ReportsShowTheStrategysSummary()
        StrategiesToDoListTests.OpenExample()
        goOTProcessCallback.RunTestsAndSignals(True, True, Now, Now, 0, False, enuNeuralNetworkPass.enuAnalyze, False, False, False)
        goOTProcessCallback.ProcessCommands(False, True)
        Dim oSummary As DataView = Nothing
        StrategiesToDoListTests.WithWindows(New Dictionary(Of String, Action(Of Form)) From {
            {"frmReportSetup", Sub(oSetup)
                                   ' The daily timeframe chosen; the report is the one the setup shows selected.
                                   Dim oPeriods As ComboBox = CType(oSetup.Controls.Find("ctlCmbPC", True)(0), ComboBox)
                                   oPeriods.SelectedIndex = oPeriods.FindStringExact(CProfile.GetPeriod(enuPeriodicity.enuPeriodDaily, 1).Description)
                                   CType(Ctl(oSetup, "cmdView"), Button).PerformClick()
                                   oSetup.Close()
                               End Sub},
            {"frmReport", Sub(oReport)
                              Dim oTab As TabPage = oReport.Controls.Find("crvReport", True)(0).Controls.OfType(Of TabControl)().First().TabPages.Cast(Of TabPage)().First(Function(t) t.Text = "Perf_Summ_Both")
                              oSummary = CType(oTab.Controls.OfType(Of DataGridView)().First().DataSource, DataView)
                              oReport.Close()
                          End Sub}},
            Sub() goOTProcessCallback.EditPrintSetup())
        Assert.True(oSummary IsNot Nothing, LoggedErrors())
        Dim oRow As DataRowView = oSummary.Cast(Of DataRowView)().First(Function(r) CStr(r("Item")) = "Example")
        Assert.True(CInt(oRow("BTTotalTrades")) > 0)
    End Sub

End Class
