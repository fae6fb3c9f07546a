Imports System.IO
Imports CyraLia

''' <summary>
''' The dialogs of the charting part, each opened by the code the program opens it with, under
''' Xvfb; the test acts on it as a user does and checks what its handlers did.
''' </summary>
Public Class FormsTests

    ''' <summary>Edit > Chart Templates: the templates of ChartTemplates\ as a tree; a double click edits one.</summary>
    <Fact>
    Public Sub ManageTemplatesListsTheTemplatesAndEditsOne()
        NewFolder()
        Dim oMgr As CChartTemplateMgr = CyraLia.modMain.goChartTemplateMgr
        Dim asNodes As New List(Of String)
        Dim bEdited As Boolean
        WhenShown(Of frmManageTemplates)(Sub(oForm)
                                             For Each oNode As TreeNode In oForm.tvwTemplates.Nodes
                                                 asNodes.Add(oNode.Text)
                                             Next
                                             oForm.tvwTemplates.SelectedNode = oForm.tvwTemplates.Nodes(0)
                                             ' Edit opens the chart options on the chosen template.
                                             WhenShown(Of frmChartOptions)(Sub(oOptions)
                                                                               bEdited = oOptions.Template Is oMgr.GetTemplate("Default", False)
                                                                               oOptions.Close()
                                                                           End Sub)
                                             oForm.cmdEdit.PerformClick()
                                             oForm.cmdClose.PerformClick()
                                         End Sub)
        oMgr.Edit(Path.Combine(msDir, "VelmeVik.otd"), enuMode.Test)
        Assert.Equal({"Default"}, asNodes.ToArray())
        Assert.True(bEdited, LoggedErrors())
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The chart options' tabs: an indicator turned on becomes a plot of the template; Save As copies the template.</summary>
    <Fact>
    Public Sub ChartOptionsTurnAnIndicatorOnAndSaveTheTemplateAs()
        NewFolder()
        Dim oMgr As CChartTemplateMgr = CyraLia.modMain.goChartTemplateMgr
        Dim oTemplate As CChartTemplate = oMgr.GetTemplate("Default", False)
        Dim oForm As New frmChartOptions
        oForm.Init(oMgr, oTemplate, Path.Combine(msDir, "VelmeVik.otd"), CChartTemplateMgr.enuTemplateCategory.enuTrades, enuMode.Test)
        oForm.Show()
        Application.DoEvents()
        Assert.Same(oForm.tabTrades, oForm.tabsMain.SelectedTab)
        ' The indicators of the library are listed, none on.
        oForm.tabsMain.SelectedTab = oForm.tabIndicators
        Application.DoEvents()
        Dim dtIndicators As DataTable = CType(oForm.tdbIndicators.DataSource, DataTable)
        Assert.True(dtIndicators.Rows.Count > 100, LoggedErrors())
        Dim oRow As DataRow = dtIndicators.Select("Indicator = 'Simple Moving Average'")(0)
        Assert.False(CBool(oRow("Enabled")))
        oRow("Enabled") = True
        oForm.UpdateIndicatorsTab()
        Dim oPlots As New CPlotTemplateCollectionCore
        oTemplate.GetPlots(oPlots)
        Assert.Equal(1, oPlots.Count)
        Assert.Equal("VTIndi110.CSimpleMovAvg", oPlots.Item(0).ProgID)
        ' Duplicate adds a second one, All Off takes them away.
        oForm.TestDuplicateIndicator()
        oPlots = New CPlotTemplateCollectionCore
        oTemplate.GetPlots(oPlots)
        Assert.Equal(2, oPlots.Count)
        oForm.cmdAllIndicatorsOff.PerformClick()
        oPlots = New CPlotTemplateCollectionCore
        oTemplate.GetPlots(oPlots)
        Assert.Equal(0, oPlots.Count)
        ' Targets: a target percentage typed is kept when the box is left.
        oForm.chkTarget1.Checked = True
        Assert.True(oTemplate.Target(0))
        oForm.txtTarget1.Text = "61.8"
        oForm.tabsMain.SelectedTab = oForm.tabTargets
        oForm.txtTarget1.Focus()
        oForm.cmbTargetMethod.Focus()
        Application.DoEvents()
        Assert.Equal(61.8F, oTemplate.TargetPercent(0))
        ' Save As: a copy under a new name, which the form goes on with.
        Dim sError As String = Nothing
        Dim oCopy As CChartTemplate = oForm.SaveAsTemplate("Copy", sError)
        Assert.True(oCopy IsNot Nothing, sError & LoggedErrors())
        Assert.True(File.Exists(Path.Combine(msDir, "ChartTemplates", "Copy.vtd")))
        Assert.Same(oCopy, oForm.Template)
        Assert.True(oCopy.Target(0))
        oForm.Close()
        oForm.Dispose()
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>Closing the program asks first; "don't ask again" is handed back.</summary>
    <Fact>
    Public Sub ConfirmCloseAnswersYesAndDontAskAgain()
        NewFolder()
        WhenShown(Of frmConfirmClose)(Sub(oForm)
                                          UserClick(oForm.chkAsk)
                                          oForm.cmdYes.PerformClick()
                                      End Sub)
        Dim bClose As Boolean, bDontAsk As Boolean
        Call New CCoreLib().InitCloseConfirm(bClose, bDontAsk)
        Assert.True(bClose)
        Assert.True(bDontAsk)
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The splash screen shows while the program starts and goes when it is done.</summary>
    <Fact>
    Public Sub SplashShowsAndGoes()
        NewFolder()
        Dim oCore As New CCoreLib
        oCore.InitializeSplashScreen("Professional", "11.0")
        oCore.ShowSplash(True)
        Application.DoEvents()
        Assert.Contains(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is frmSplash AndAlso f.Visible)
        oCore.TerminateSplashScreen()
        Application.DoEvents()
        Assert.DoesNotContain(Application.OpenForms.Cast(Of Form)(), Function(f) TypeOf f Is frmSplash)
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>Help > About: the edition, the release and the licensee.</summary>
    <Fact>
    Public Sub AboutShowsTheEditionAndRelease()
        NewFolder()
        Dim sEdition As String = Nothing, sRelease As String = Nothing
        WhenShown(Of frmAbout)(Sub(oForm)
                                   sEdition = oForm.lblEdition.Text
                                   sRelease = oForm.lblReleaseNum.Text
                                   oForm.cmdOK.PerformClick()
                               End Sub)
        Using oAbout As New frmAbout
            oAbout.Display("Professional")
        End Using
        Assert.Equal("Professional", sEdition)
        Assert.StartsWith("Release ", sRelease)
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The server scans' login: OK keeps the user and password and starts the scans.</summary>
    <Fact>
    Public Sub ServerSettingsKeepTheLogin()
        NewFolder()
        Dim nStarted As Integer
        goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make()
        WhenShown(Of frmServerSettings)(Sub(oForm)
                                            oForm.txtUserName.Text = "trader"
                                            oForm.txtPassword.Text = "secret"
                                            oForm.cmdOK.PerformClick()
                                        End Sub)
        Using oForm As New frmServerSettings
            oForm.Initialize()
            oForm.Display()
        End Using
        Assert.Equal("trader", goGlobals.goIni.LoadData("ServerScan Settings", "Username", ""))
        Assert.Equal("secret", goGlobals.goIni.LoadData("ServerScan Settings", "Password", ""))
        ' The servers come from Database\VTWeb.ini as the build ships it.
        Dim asServers() As String = Nothing, lPort As Long, sUser As String = Nothing, sPassword As String = Nothing, nTimeout As Integer
        Using oForm As New frmServerSettings
            oForm.GetLoginInfo(asServers, lPort, sUser, sPassword, nTimeout)
        End Using
        Assert.Equal("trader", sUser)
        Assert.Contains("localhost", asServers)
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
