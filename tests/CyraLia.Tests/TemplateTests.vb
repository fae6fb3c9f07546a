Imports System.IO
Imports CyraLia

''' <summary>
''' The chart options as the template manager opens them (EditTemplate): a colour scheme picked on
''' the Colors tab and a real-time field chosen on the Statistics tab go into the template, closing
''' the form writes it to its .vtd, and the file read back has both.
''' </summary>
Public Class TemplateTests

    <Fact>
    Public Sub ColourAndFieldChangedInTheOptionsAreSavedAndLoadedBack()
        NewFolder()
        Dim oMgr As CChartTemplateMgr = moTemplates
        Dim oTemplate As CChartTemplate = oMgr.GetTemplate("Default", False)
        Assert.True(oTemplate IsNot Nothing, ErrorLog())
        Dim nRefreshes As Integer
        AddHandler oTemplate.Apply, Sub(bRender As Boolean) nRefreshes += 1

        ' The form shown by the manager's code path; the test acts as the user does.
        Dim nBackground As Integer, sField As String = Nothing
        WhenShown("frmChartOptions", Sub(oForm)
                                         ' The Colors tab: the Reversed scheme makes the background black.
                                         Dim tabsMain As TabControl = Ctl(Of TabControl)(oForm, "tabsMain")
                                         tabsMain.SelectedTab = Ctl(Of TabPage)(oForm, "tabColors")
                                         Dim cmbColorScheme As ComboBox = Ctl(Of ComboBox)(oForm, "cmbColorScheme")
                                         cmbColorScheme.SelectedIndex = cmbColorScheme.FindStringExact("Reversed")
                                         nBackground = Ctl(Of Label)(oForm, "lblColorBackground").BackColor.ToArgb
                                         ' The Statistics tab: the first field becomes "Last".
                                         tabsMain.SelectedTab = Ctl(Of TabPage)(oForm, "tabStatistics")
                                         Dim cmbField01 As ComboBox = Ctl(Of ComboBox)(oForm, "cmbField01")
                                         cmbField01.SelectedIndex = enuChartField.enuChartFieldLast + 1
                                         sField = CStr(cmbField01.SelectedItem)
                                         Ctl(Of Button)(oForm, "cmdClose").PerformClick()
                                     End Sub)
        oMgr.EditTemplate(oTemplate, Path.Combine(msDir, "VelmeVik.otd"), CChartTemplateMgr.enuTemplateCategory.enuDefault, enuMode.Test)

        Assert.Equal(Color.Black.ToArgb, nBackground)
        Assert.Equal("Last", sField)
        Assert.True(nRefreshes >= 2, "the charts of the template redraw on each change")
        Assert.False(oTemplate.Dirty, "closing saved the template")

        ' A template read anew from the file.
        Dim oLoaded As New CChartTemplate
        oLoaded.Initialize(Path.Combine(msDir, "ChartTemplates", "Default.vtd"), "Default", "Ini", False)
        Assert.Equal(0, oLoaded.ColorBackground)
        Assert.Equal(&HFFFFFF, oLoaded.ColorText)
        Assert.Equal(CInt(enuChartField.enuChartFieldLast), oLoaded.RTField(0))
        Assert.Equal(enuChartColorScheme.enuChartColorSchemeReversed, oLoaded.ColorScheme)
        ' What was not touched keeps its value.
        Assert.Equal(New CChartTemplate().ColorDivider, oLoaded.ColorDivider)
        Assert.Equal(-1, oLoaded.RTField(1))

        ' Opened again, the form shows what was saved.
        Dim sShown As String = Nothing
        WhenShown("frmChartOptions", Sub(oForm)
                                         sShown = CStr(Ctl(Of ComboBox)(oForm, "cmbField01").SelectedItem) & "/" & Ctl(Of Label)(oForm, "lblColorBackground").BackColor.ToArgb
                                         Ctl(Of Button)(oForm, "cmdClose").PerformClick()
                                     End Sub)
        oMgr.EditTemplate(oLoaded, Path.Combine(msDir, "VelmeVik.otd"), CChartTemplateMgr.enuTemplateCategory.enuDefault, enuMode.Test)
        Assert.Equal("Last/" & Color.Black.ToArgb, sShown)
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>A template asked for by name that has no file yet (create if missing, as the plug-ins ask through IChartTemplateManager) is made in ChartTemplates\ and listed there; deleting it takes it off the list.</summary>
    <Fact>
    Public Sub AMissingTemplateAskedForIsMadeInTheTemplatesFolder()
        NewFolder()
        Dim oMgr As CChartTemplateMgr = moTemplates
        Dim oTemplate As CChartTemplate = oMgr.GetTemplate("Made", True)
        Assert.True(oTemplate IsNot Nothing, ErrorLog())
        Assert.Equal("Made", oTemplate.Name)
        Assert.True(oMgr.TemplateTree.Item("Made") IsNot Nothing, "the templates' list shows it")
        oMgr.Delete("Made")
        Assert.True(oMgr.TemplateTree.Item("Made") Is Nothing, "deleting takes it off the list")
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
