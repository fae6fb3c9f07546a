Imports System.IO
Imports CyraLia

''' <summary>
''' The chart options as the template manager opens them (EditTemplate): a colour picked on the
''' Colors tab and a real-time field chosen on the Statistics tab go into the template, closing the
''' form writes it to its .vtd, and the file read back has both.
''' </summary>
Public Class TemplateTests

    <Fact>
    Public Sub ColourAndFieldChangedInTheOptionsAreSavedAndLoadedBack()
        NewFolder()
        Dim oMgr As CChartTemplateMgr = CyraLia.modMain.goChartTemplateMgr
        Dim oTemplate As CChartTemplate = oMgr.GetTemplate("Default", False)
        Assert.True(oTemplate IsNot Nothing, ErrorLog())
        Dim nRefreshes As Integer
        AddHandler oTemplate.Apply, Sub(bRender As Boolean) nRefreshes += 1

        ' The form shown by the manager's code path; the test acts as the user does.
        Dim sBackground As String = Nothing, sField As String = Nothing
        WhenShown(Of frmChartOptions)(Sub(oForm)
                                          ' The Colors tab: the background label takes a colour (as the
                                          ' colour dialog would), the scheme becomes Custom.
                                          oForm.tabsMain.SelectedTab = oForm.tabColors
                                          oForm.SetColor(oForm.lblColorBackground, Color.FromArgb(255, 10, 20, 30))
                                          sBackground = oForm.cmbColorScheme.Text
                                          ' The Statistics tab: the first field becomes "Last".
                                          oForm.tabsMain.SelectedTab = oForm.tabStatistics
                                          oForm.cmbField01.SelectedIndex = enuChartField.enuChartFieldLast + 1
                                          sField = CStr(oForm.cmbField01.SelectedItem)
                                          oForm.cmdClose.PerformClick()
                                      End Sub)
        oMgr.EditTemplate(oTemplate, Path.Combine(msDir, "VelmeVik.otd"), CChartTemplateMgr.enuTemplateCategory.enuDefault, enuMode.Test)

        Assert.Equal("Custom", sBackground)
        Assert.Equal("Last", sField)
        Assert.True(nRefreshes >= 2, "the charts of the template redraw on each change")
        Assert.False(oTemplate.Dirty, "closing saved the template")

        ' A template read anew from the file.
        Dim oLoaded As New CChartTemplate
        oLoaded.Initialize(Path.Combine(msDir, "ChartTemplates", "Default.vtd"), "Default", "Ini", False)
        Assert.Equal(ColorTranslator.ToOle(Color.FromArgb(10, 20, 30)), oLoaded.ColorBackground)
        Assert.Equal(CInt(enuChartField.enuChartFieldLast), oLoaded.RTField(0))
        Assert.Equal(enuChartColorScheme.enuChartColorSchemeCustom, oLoaded.ColorScheme)
        ' What was not touched keeps its value.
        Assert.Equal(New CChartTemplate().ColorGrid, oLoaded.ColorGrid)
        Assert.Equal(-1, oLoaded.RTField(1))

        ' Opened again, the form shows what was saved.
        Dim oForm2 As New frmChartOptions
        oForm2.Init(oMgr, oLoaded, Path.Combine(msDir, "VelmeVik.otd"), CChartTemplateMgr.enuTemplateCategory.enuDefault, enuMode.Test)
        Assert.Equal(Color.FromArgb(10, 20, 30).ToArgb, oForm2.lblColorBackground.BackColor.ToArgb)
        Assert.Equal("Last", CStr(oForm2.cmbField01.SelectedItem))
        oForm2.Dispose()
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
