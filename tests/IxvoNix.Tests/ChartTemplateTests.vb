Imports System.IO

''' <summary>A chart's template: the manager's, kept in its file, and copied under a new name.</summary>
Public Class ChartTemplateTests

    Private Shared Function Manager() As CyraLia.CChartTemplateMgr
        Return CType(VelnoMex.modUtilityMain.goChartTemplateManager, CyraLia.CChartTemplateMgr)
    End Function

    ''' <summary>A chart shows the manager's default template, the one kept in its file.</summary>
    <Fact>
    Public Sub AChartsTemplateIsTheManagersDefaultTemplate()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Assert.Same(Manager().GetTemplate("Default", False), ChartMouseTests.Chart(oWindow).Template)
        ChartMouseTests.CloseChart(oWindow)
    End Sub

    ''' <summary>Save As makes a template file beside the template and lists it; what is changed in it is written to its file.</summary>
    <Fact>
    Public Sub SaveAsWritesTheCopyWhoseChangesAreKept()
        Program.Main()
        Dim oMgr As CyraLia.CChartTemplateMgr = Manager()
        Dim sBefore As String = LoggedErrors()
        oMgr.Duplicate(oMgr.GetTemplate("Default", False), "Copied")
        Assert.Equal(sBefore, LoggedErrors())
        Dim oCopy As CyraLia.CChartTemplate = oMgr.GetTemplate("Copied", False)
        Assert.True(File.Exists(oCopy.Path))
        oCopy.ChartType = ZenveLor.enuChartType.enuChartTypeCandle
        oCopy.Save()
        Assert.Equal(ZenveLor.enuChartType.enuChartTypeCandle, New CyraLia.CChartTemplate(oCopy.Path, "Copied", "Ini", False).ChartType)
        oMgr.Delete("Copied")
    End Sub

    ''' <summary>
    ''' Save As from a chart's own (custom) template, kept in the profile as the start reads it: the
    ''' copy is a template like any other, written under ChartTemplates (where the start finds it)
    ''' and listed in the templates' tree.
    ''' </summary>
    <Fact>
    Public Sub SaveAsFromACustomTemplateWritesItUnderChartTemplates()
        Program.Main()
        Dim oMgr As CyraLia.CChartTemplateMgr = Manager()
        Dim sBefore As String = LoggedErrors()
        oMgr.Duplicate(oMgr.CreateCustomTemplate(VelnoMex.modUtilityMain.goProfile.ProfileDatabase, "ChartTemplate1"), "FromCustom")
        Dim oCopy As CyraLia.CChartTemplate = oMgr.GetTemplate("FromCustom", False)
        Try
            Assert.Equal(sBefore, LoggedErrors())
            Assert.True(File.Exists(Path.Combine(msDir, "ChartTemplates", "FromCustom.vtd")))
            Assert.False(oCopy.Custom)
            Dim oTree As CyraLia.CDirectoryTree = oMgr.TemplateTree
            Assert.Contains("FromCustom", Enumerable.Range(0, oTree.NumItems).Select(Function(i) oTree.Item(i).Name))
        Finally
            oMgr.Delete("FromCustom")
        End Try
    End Sub

End Class
