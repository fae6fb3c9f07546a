Imports System.IO

''' <summary>A chart's template: the manager's, kept in its file, and copied under a new name.</summary>
Public Class ChartTemplateTests

    ''' <summary>A chart shows the default template of the manager; what Chart Options changes in it is written to its file.</summary>
    <Fact>
    Public Sub AChartsTemplateIsTheDefaultTemplateKeptInItsFile()
        Dim oWindow As Object = ChartMouseTests.OpenChart("ACME")
        Dim oTemplate As CyraLia.CChartTemplate = ChartMouseTests.Chart(oWindow).Template
        Assert.Equal("Default", oTemplate.Name)
        Dim nType As ZenveLor.enuChartType = oTemplate.ChartType
        oTemplate.ChartType = If(nType = ZenveLor.enuChartType.enuChartTypeCandle, ZenveLor.enuChartType.enuChartTypeBar, ZenveLor.enuChartType.enuChartTypeCandle)
        oTemplate.Save()
        Dim oReread As New CyraLia.CChartTemplate(oTemplate.Path, "Default", "Ini", False)
        Assert.Equal(oTemplate.ChartType, oReread.ChartType)
        oTemplate.ChartType = nType
        oTemplate.Save()
        ChartMouseTests.CloseChart(oWindow)
    End Sub

    ''' <summary>Save As makes a template file beside the template and lists it in the manager.</summary>
    <Fact>
    Public Sub SaveAsWritesTheCopyAndListsIt()
        Program.Main()
        Dim oMgr As CyraLia.CChartTemplateMgr = CType(VelnoMex.modUtilityMain.goChartTemplateManager, CyraLia.CChartTemplateMgr)
        Dim sBefore As String = LoggedErrors()
        oMgr.Duplicate(oMgr.GetTemplate("Default", False), "Copied")
        Assert.Equal(sBefore, LoggedErrors())
        Dim oCopy As CyraLia.CChartTemplate = oMgr.GetTemplate("Copied", False)
        Assert.NotNull(oCopy)
        Assert.True(File.Exists(oCopy.Path))
        oMgr.Delete("Copied")
    End Sub

End Class
