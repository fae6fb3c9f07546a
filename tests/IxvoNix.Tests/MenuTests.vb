Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The main window's menus, a group a test: each command is chosen from the running program's
''' menu (or, where the menu asks for a file first, handed to the IVTMDIMain member as mdiMain's
''' handler hands it the file chosen), and the window it opens or the state it changes is checked.
''' </summary>
Public Class MenuTests

    <Fact>
    Public Sub FileNewMakesAndOpensAProfileAndOpenGoesBack()
        Program.Main()
        Dim sNew As String = Path.Combine(msDir, "PROFILES", "Second.vtp")
        ' The open profile's symbols wait for their analysis: the new profile drops them (there
        ' their analysis fails and stays pending, which keeps the throttle's AutoTrade waiting).
        Converted().mnuFileOpenProfileClick("Default")
        goOTProcessCallback.UpdateAllStrategyTables()
        Assert.NotEqual(0, goOTProcessCallback.ProcessSymbolCmdCount())

        Converted().mnuFileNewClick(sNew)

        Assert.True(File.Exists(sNew), LoggedErrors())
        Assert.Equal(0, goOTProcessCallback.ProcessSymbolCmdCount())
        Assert.Equal("Second", modUtilityMain.goProfile.Name)
        Converted().mnuFileOpenClick(Path.Combine(msDir, "PROFILES", "Default.vtp"))
        Assert.Equal("Default", modUtilityMain.goProfile.Name)
        ' A cancelled dialog hands no file: nothing changes.
        Converted().mnuFileNewClick("")
        Assert.Equal("Default", modUtilityMain.goProfile.Name)
    End Sub

    <Fact>
    Public Sub EditSymbolListOpensTheSymbolListWindow()
        Dim oMain As IxvoNix.mdiMain = Program.Main()

        Assert.True(ChooseWithDialog(Of CyraLia.frmSymbolList)(oMain.mnuEditSymbolList) IsNot Nothing, LoggedErrors())
    End Sub

    <Fact>
    Public Sub ToolsGeometryServerIsSwitchedOnAndOff()
        Dim oMain As IxvoNix.mdiMain = Program.Main()

        oMain.mnuToolsEnableGeometryServer.PerformClick()
        Assert.NotNull(VTProcess110.modMain.goServerScans)
        Assert.True(CBool(modUtilityMain.goGlobals.goIni.LoadData("Options", "GeometryServer", False)))

        oMain.mnuToolsDisableGeometryServer.PerformClick()
        Assert.Null(VTProcess110.modMain.goServerScans)
    End Sub

    <Fact>
    Public Sub HelpAboutShowsTheAboutWindowAndRegistrationStaysRefused()
        Dim oMain As IxvoNix.mdiMain = Program.Main()

        Assert.True(ChooseWithDialog(Of CyraLia.frmAbout)(oMain.mnuHelpAbout) IsNot Nothing, LoggedErrors())

        ' The CD keys go to the licence server, which refuses: what the licence closes stays closed.
        ChooseWithDialog(Of Form)(oMain.mnuHelpRegistration)
        Dim oSecurity As New VTIndi110.CSecurity
        oSecurity.Initialize()
        Assert.False(oSecurity.AuthorizedPRO)
    End Sub

    <Fact>
    Public Sub TestExchangeInfoRunsTheSelfTestAndLogsItsResult()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        modUtilityMain.goGlobals.AutoTesting = True

        oMain.mnuTestExchangeInfo.PerformClick()

        Assert.True(WaitFor(Function() ErrorLog().Contains("Test ExchangeInfo: ")), LoggedErrors())
        Assert.Contains("Test ExchangeInfo: ", ErrorLog())
    End Sub

    <Fact>
    Public Sub WindowCloseAllChartsClosesTheChartWindows()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Assert.NotEmpty(OpenForms(Of IxvoNix.frmDirectX)().Where(Function(f) Not f Is oMain))

        Converted().mnuWindowCloseAllChartsClick()

        Assert.True(WaitFor(Function() Not OpenForms(Of IxvoNix.frmDirectX)().Any(Function(f) Not f Is oMain)), LoggedErrors())
        ' The profile's chart opens again with the profile.
        Converted().mnuFileOpenProfileClick("Default")
    End Sub

    <Fact>
    Public Sub PopupColumnsNameHidesTheFocusListColumn()
        Program.Main()
        Dim bShown As Boolean = modUtilityMain.goProfileIni.LoadData("Columns", "Name", True)

        Converted().mnuPopupColumnsNameClick()

        Assert.Equal(Not bShown, CBool(modUtilityMain.goProfileIni.LoadData("Columns", "Name", True)))
    End Sub

End Class
