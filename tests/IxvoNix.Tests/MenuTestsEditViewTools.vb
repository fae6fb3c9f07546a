Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The Edit, View and Tools menus, a group a test: each command is chosen from the running
''' program's menu, and the window it opens (the owning part's), or the state it changes, is
''' checked; what a licence keeps closed stays closed.
''' </summary>
Public Class MenuTestsEditViewTools

    ''' <summary>A menu item of the main window by its name (most are Friend to the program).</summary>
    ''' <summary>The type of the window the command showed (Nothing when none did).</summary>
    Private Shared Function Shown(ByVal sItem As String) As String
        Return ChooseWithDialog(Of Form)(Item(sItem))?.GetType().FullName
    End Function

    ''' <summary>The caption of the message box the command showed (Nothing when none did).</summary>
    Private Shared Function MessageCaption(ByVal sItem As String) As String
        Dim oForm As Form = ChooseWithDialog(Of Form)(Item(sItem))
        Return If(oForm Is Nothing, Nothing, oForm.Text)
    End Function

    <Fact>
    Public Sub EditOpensTheSettingsWindowsOfTheirParts()
        Program.Main()
        Dim sErrors As String = LoggedErrors()

        Assert.Equal("VTBrokerageEngine110.frmBrokerageSettings", Shown("mnuEditBrokerSettings"))
        ' Elite Trader asks for the registration (Help > Registration), which the licence server refuses.
        Assert.Equal("Elite Trader Settings Error", MessageCaption("mnuEditEliteTrader"))
        Assert.Equal("VTExchangeMgr110.frmExchangeHolidayEdit", Shown("mnuHolidayEdit"))
        Assert.Equal("CyraLia.frmServerSettings", Shown("mnuEditServerSettings"))
        ' OmniLanguage is shown only to a PRO licence, which the licence server refuses.
        Assert.False(Item("mnuEditVBA").Available)
        Assert.Equal("VTVBA110.frmIDE", Shown("mnuEditVBA"))
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    <Fact>
    Public Sub ViewShowsThePortfolioThrottleAndSessionsAndKeepsTradeViewClosed()
        Program.Main()
        Dim sErrors As String = LoggedErrors()

        Assert.Equal("VTBrokerageUI110.frmBrokerManager", Shown("mnuViewBrokerage"))
        ' Positions: the portfolio window on its positions' page.
        Item("mnuViewPositions").PerformClick()
        Dim oPortfolio As Form = OpenForms(Of Form)().Single(Function(f) f.GetType().FullName = "VTBrokerageUI110.frmBrokerManager")
        Assert.True(oPortfolio.Visible, LoggedErrors())
        Assert.Equal("tpOpenPositionInfo", CType(oPortfolio.Controls.Find("tabBrokerAreas", True)(0), TabControl).SelectedTab.Name)
        oPortfolio.Close()
        Assert.Equal("VTTradeThrottle110.frmTradeThrottle", Shown("mnuViewTradeThrottle"))
        ' TradeView is an entitlement of the vendor's server, which grants none.
        Assert.Equal("TradeView Error", MessageCaption("mnuViewTradeView"))

        Dim bAllSessions As Boolean = goGlobals.AllSessions
        Item("mnuViewAllSessions").PerformClick()
        Assert.Equal(Not bAllSessions, goGlobals.AllSessions)
        Item("mnuViewAllSessions").PerformClick()
        Assert.Equal(bAllSessions, goGlobals.AllSessions)
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    <Fact>
    Public Sub ToolsOpenTheirWindowsAndNoDatafeedIsSet()
        Program.Main()
        Dim sErrors As String = LoggedErrors()

        Assert.Equal("CyraLia.frmOptions", Shown("mnuToolsOptions"))
        Assert.Equal("CyraLia.frmMoneyZone", Shown("mnuToolsMoneyZone"))
        Assert.Equal("VTVotingEngine110.frmTradeScopeManager", Shown("mnuToolsTradeScope"))

        ' Import Prior Settings offers the prior versions installed (none: nothing shows).
        Assert.Null(Shown("mnuToolsImportPriorSettings"))
        Dim sPrior As String = Path.Combine(msDir, "Prior")
        Directory.CreateDirectory(sPrior)
        File.WriteAllText(Path.Combine(sPrior, "VelmeVik100.exe"), "")
        Const KEY As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\VelmeVik100.exe"
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey(KEY)
            oKey.SetValue("Path", sPrior)
        End Using
        Try
            Assert.Equal("CyraLia.frmImportSettings", Shown("mnuToolsImportPriorSettings"))
        Finally
            Registry.LocalMachine.DeleteSubKey(KEY)
        End Try

        ' No feed is set (a new installation's data settings): there is none to connect.
        Item("mnuToolsInitializeDatafeed").PerformClick()
        Assert.False(VTProcess110.modMain.goDataServer.IsIntradayDataFeed())
        Item("mnuToolsDisconnect").PerformClick()
        Assert.False(VTProcess110.modMain.goDataServer.IsIntradayDataFeed())
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

End Class
