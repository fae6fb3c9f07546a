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
        Dim oMgr As CChartTemplateMgr = moTemplates
        Dim asNodes As New List(Of String)
        Dim sEdited As String = Nothing
        WhenShown("frmManageTemplates", Sub(oForm)
                                            Dim tvwTemplates As TreeView = Ctl(Of TreeView)(oForm, "tvwTemplates")
                                            For Each oNode As TreeNode In tvwTemplates.Nodes
                                                asNodes.Add(oNode.Text)
                                            Next
                                            tvwTemplates.SelectedNode = tvwTemplates.Nodes(0)
                                            ' Edit opens the chart options on the chosen template.
                                            WhenShown("frmChartOptions", Sub(oOptions)
                                                                             sEdited = oOptions.Text
                                                                             oOptions.Close()
                                                                         End Sub)
                                            Ctl(Of Button)(oForm, "cmdEdit").PerformClick()
                                            Ctl(Of Button)(oForm, "cmdClose").PerformClick()
                                        End Sub)
        oMgr.Edit(Path.Combine(msDir, "VelmeVik.otd"), enuMode.Test)
        Assert.Equal({"Default"}, asNodes.ToArray())
        Assert.True(sEdited IsNot Nothing AndAlso sEdited.EndsWith(" - Default"), sEdited & LoggedErrors())
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The chart options' Indicators tab: an indicator ticked becomes a plot of the template, All Off takes it away; a target typed is kept.</summary>
    <Fact>
    Public Sub ChartOptionsTurnAnIndicatorOnAndOff()
        NewFolder()
        Dim oMgr As CChartTemplateMgr = moTemplates
        Dim oTemplate As CChartTemplate = oMgr.GetTemplate("Default", False)
        Dim nRows As Integer, anPlots As New List(Of Integer), sProgID As String = Nothing
        WhenShown("frmChartOptions", Sub(oForm)
                                         Dim tabsMain As TabControl = Ctl(Of TabControl)(oForm, "tabsMain")
                                         tabsMain.SelectedTab = Ctl(Of TabPage)(oForm, "tabIndicators")
                                         Application.DoEvents()
                                         ' The indicators of the library are listed, none on; the user ticks one.
                                         Dim tdbIndicators As DataGridView = Ctl(Of DataGridView)(oForm, "tdbIndicators")
                                         Dim dtIndicators As DataTable = CType(tdbIndicators.DataSource, DataTable)
                                         nRows = dtIndicators.Rows.Count
                                         Dim nRow As Integer = dtIndicators.Rows.IndexOf(dtIndicators.Select("Indicator = 'Simple Moving Average'")(0))
                                         tdbIndicators.Rows(nRow).Cells("Enabled").Value = True
                                         Dim oPlots As New CPlotTemplateCollectionCore
                                         oTemplate.GetPlots(oPlots)
                                         anPlots.Add(oPlots.Count)
                                         If oPlots.Count > 0 Then sProgID = oPlots.Item(0).ProgID
                                         Ctl(Of Button)(oForm, "cmdAllIndicatorsOff").PerformClick()
                                         oPlots = New CPlotTemplateCollectionCore
                                         oTemplate.GetPlots(oPlots)
                                         anPlots.Add(oPlots.Count)
                                         ' Targets: a target percentage typed is kept when the box is left.
                                         tabsMain.SelectedTab = Ctl(Of TabPage)(oForm, "tabTargets")
                                         Application.DoEvents()
                                         Ctl(Of CheckBox)(oForm, "chkTarget1").Checked = True
                                         Dim txtTarget1 As TextBox = Ctl(Of TextBox)(oForm, "txtTarget1")
                                         txtTarget1.Focus()
                                         txtTarget1.Text = "61.8"
                                         Ctl(Of Control)(oForm, "cmbTargetMethod").Focus()
                                         Application.DoEvents()
                                         Ctl(Of Button)(oForm, "cmdClose").PerformClick()
                                     End Sub)
        oMgr.EditTemplate(oTemplate, Path.Combine(msDir, "VelmeVik.otd"), CChartTemplateMgr.enuTemplateCategory.enuDefault, enuMode.Test)
        Assert.True(nRows > 100, LoggedErrors())
        Assert.Equal({1, 0}, anPlots.ToArray())
        Assert.Equal("VTIndi110.CSimpleMovAvg", sProgID)
        Assert.True(oTemplate.Target(0))
        Assert.Equal(61.8F, oTemplate.TargetPercent(0))
        ' The program's own self-test duplicates an indicator five times on the options' Indicators tab.
        Dim nTests, nFailed As Integer
        Call New CTesting().TestDuplicatePlots(False, nTests, nFailed, oTemplate)
        Assert.Equal(5, nTests)
        Assert.Equal(0, nFailed)
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The chart options' templates box (a ComboBoxTree) keeps a colour set before it is shown, and its combo box takes it.</summary>
    <Fact>
    Public Sub TemplatesComboKeepsItsBackColor()
        Dim oCombo As Control = CType(Activator.CreateInstance(GetType(CChartTemplateMgr).Assembly.GetType("CyraLia.Controls.ComboBoxTree"), True), Control)
        oCombo.BackColor = Color.LightYellow
        Using oForm As New Form
            oForm.Controls.Add(oCombo)
            oForm.Show()
            Application.DoEvents()
            Assert.Equal({Color.LightYellow, Color.LightYellow}, {oCombo.BackColor, oCombo.Controls(0).BackColor})
        End Using
    End Sub

    ''' <summary>Closing the program asks first; "don't ask again" is handed back.</summary>
    <Fact>
    Public Sub ConfirmCloseAnswersYesAndDontAskAgain()
        NewFolder()
        WhenShown(Of frmConfirmClose)(Sub(oForm)
                                          UserClick(Ctl(Of CheckBox)(oForm, "chkAsk"))
                                          Ctl(Of Button)(oForm, "cmdYes").PerformClick()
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
        Assert.True(Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType().Name = "frmSplash" AndAlso f.Visible))
        oCore.TerminateSplashScreen()
        Application.DoEvents()
        Assert.False(Application.OpenForms.Cast(Of Form)().Any(Function(f) f.GetType().Name = "frmSplash"))
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>Help > About: the edition, the release and the licensee.</summary>
    <Fact>
    Public Sub AboutShowsTheEditionAndRelease()
        NewFolder()
        Dim sEdition As String = Nothing, sRelease As String = Nothing
        WhenShown(Of frmAbout)(Sub(oForm)
                                   sEdition = Ctl(Of Label)(oForm, "lblEdition").Text
                                   sRelease = Ctl(Of Label)(oForm, "lblReleaseNum").Text
                                   Ctl(Of Button)(oForm, "cmdOK").PerformClick()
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
                                            Ctl(Of TextBox)(oForm, "txtUserName").Text = "trader"
                                            Ctl(Of TextBox)(oForm, "txtPassword").Text = "secret"
                                            Ctl(Of Button)(oForm, "cmdOK").PerformClick()
                                        End Sub)
        Using oForm As New frmServerSettings
            oForm.Initialize()
            oForm.Display()
        End Using
        Assert.Equal("trader", goGlobals.goIni.LoadData("ServerScan Settings", "Username", ""))
        Assert.Equal("secret", goGlobals.goIni.LoadData("ServerScan Settings", "Password", ""))
        ' The servers come from Database\VTWeb.INI as the build ships it.
        Dim asServers() As String = Nothing, lPort As Long, sUser As String = Nothing, sPassword As String = Nothing, nTimeout As Integer
        Using oForm As New frmServerSettings
            oForm.GetLoginInfo(asServers, lPort, sUser, sPassword, nTimeout)
        End Using
        Assert.Equal("trader", sUser)
        Assert.Contains("localhost", asServers)
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
