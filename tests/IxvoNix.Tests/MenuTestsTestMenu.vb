Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The Test menu's self-tests, each chosen from the running program's menu: the test the part
''' holds runs to its end and its result is logged ("Test X: n tests, m failed."); and the chart
''' book's popup commands of the chart windows.
''' </summary>
Public Class MenuTestsTestMenu

    ''' <summary>The menu item chosen and the self-test's result line, once it is logged.</summary>
    Private Shared Function RunTest(ByVal oItem As ToolStripMenuItem) As String
        modUtilityMain.goGlobals.AutoTesting = True
        Dim nStart As Integer = ErrorLog().Length
        Dim sTest As String = oItem.Name.Substring(7)
        Dim oResult As Text.RegularExpressions.Match = Nothing
        oItem.PerformClick()
        WaitFor(Function()
                    oResult = Text.RegularExpressions.Regex.Match(ErrorLog().Substring(nStart), "Test " & sTest & ": (\d+) tests, (\d+) failed")
                    Return oResult.Success
                End Function, 300)
        Assert.True(oResult.Success, ErrorLog().Substring(nStart))
        Return oResult.Value
    End Function

    ''' <summary>A chart window's popup item (the popups' items are the window's own).</summary>
    Private Shared Function PopupItem(ByVal oMain As IxvoNix.mdiMain, ByVal sName As String) As ToolStripItem
        Return CType(GetType(IxvoNix.frmDirectX).GetProperty(sName, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).GetValue(oMain), ToolStripItem)
    End Function

    <Fact>
    Public Sub IndicatorPlottingEditsEveryPlotsSettings()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        ' Every indicator's, system's, stop's and pattern's settings window is made and filled.
        Assert.Matches("Test Indicators: [1-9]\d+ tests, 0 failed", RunTest(oMain.mnuTestIndicators))
    End Sub

    <Fact>
    Public Sub ChartingRunsTheChartOptionsTestToItsEnd()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        ' The chart options window's controls and grids are set, saved and read back; the program goes on.
        Assert.Matches("Test Charting: [1-9]\d+ tests", RunTest(oMain.mnuTestCharting))
        Assert.True(oMain.Visible)
    End Sub

    <Fact>
    Public Sub ProfilesImportsAnOldProfileIntoANewStrategy()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        ' The program folder's strategy templates, as the build lays them out.
        Dim sTemplates As String = Path.Combine(msDir, "Strategies", "Template")
        Directory.CreateDirectory(sTemplates)
        For Each sFile As String In Directory.GetFiles(Path.Combine(msDir, "..", "..", "..", "..", "out", "Strategies", "Template"))
            File.Copy(sFile, Path.Combine(sTemplates, Path.GetFileName(sFile)), True)
        Next
        File.Delete(Path.Combine(msDir, "Strategies", "Default.ots"))
        ' An old profile (its systems' flags and parameters, its model's name) and its model (the stops').
        Const sCreate As String = ";LANGID=0x0409;CP=1252;COUNTRY=0"
        Directory.CreateDirectory(Path.Combine(msDir, "PROFILES"))
        Directory.CreateDirectory(Path.Combine(msDir, "Models"))
        File.Delete(Path.Combine(msDir, "PROFILES", "Default.otp"))
        File.Delete(Path.Combine(msDir, "Models", "Made.otm"))
        Dim oOld As DAO.Database = modUtility.goDBEngine.CreateDatabase(Path.Combine(msDir, "PROFILES", "Default.otp"), sCreate)
        oOld.Execute("CREATE TABLE [Systems] ([Name] TEXT(50), [Test] INTEGER, [Optimize] INTEGER, [Force] INTEGER, [OptParam0] INTEGER, [FixParam0] SINGLE)")
        oOld.Execute("INSERT INTO [Systems] VALUES ('DMI', 1, 0, 1, 1, 9)")
        oOld.Execute("CREATE TABLE [INI] ([Section] TEXT(50), [Item] TEXT(50), [DataString] TEXT(50), [DataBoolean] BIT, [DataSingle] SINGLE)")
        oOld.Execute("INSERT INTO [INI] VALUES ('Global', 'Model', 'Made', 0, 0)")
        oOld.Close()
        Dim oModel As DAO.Database = modUtility.goDBEngine.CreateDatabase(Path.Combine(msDir, "Models", "Made.otm"), sCreate)
        oModel.Execute("CREATE TABLE [INI] ([Section] TEXT(50), [Item] TEXT(50), [DataString] TEXT(50), [DataBoolean] BIT, [DataSingle] SINGLE)")
        oModel.Execute("INSERT INTO [INI] VALUES ('Break Even Stop', 'Enabled', '', -1, 0)")
        oModel.Execute("INSERT INTO [INI] VALUES ('Break Even Stop', 'Parameter_2', '', 0, 21)")
        oModel.Close()

        Dim nErrors As Integer = LoggedErrors().Length
        Assert.Matches("Test Profiles: \d+ tests, 0 failed", RunTest(oMain.mnuTestProfiles))
        Assert.Equal("", LoggedErrors().Substring(nErrors))

        ' The new strategy Default holds the old profile's system and its model's stop settings.
        Dim oStrategy As DAO.Database = modUtility.goDBEngine.OpenDatabase(Path.Combine(msDir, "Strategies", "Default.ots"))
        Dim rs As DAO.Recordset = oStrategy.OpenRecordset("SELECT [Enabled], [Force] FROM [Default_SystemTesting_Systems] WHERE [Name] = 'DMI'")
        Assert.True(CBool(rs("Enabled").Value) AndAlso CBool(rs("Force").Value))
        rs = oStrategy.OpenRecordset("SELECT [Optimize], [DefaultValue] FROM [Default_SystemTesting_Parameters] WHERE [Name] = 'DMI' AND [Parameter] = 0")
        Assert.True(CBool(rs("Optimize").Value))
        Assert.Equal(9.0F, CSng(rs("DefaultValue").Value))
        rs = oStrategy.OpenRecordset("SELECT [Enabled] FROM [Default_Orders_Stops] WHERE [Stop] = 'Break Even Stop'")
        Assert.True(CBool(rs("Enabled").Value))
        rs = oStrategy.OpenRecordset("SELECT [DefaultValue] FROM [Default_Orders_Parameters] WHERE [Stop] = 'Break Even Stop' AND [Parameter] = 2")
        Assert.Equal(21.0F, CSng(rs("DefaultValue").Value))
        oStrategy.Close()
    End Sub

    <Fact>
    Public Sub ChartBookPagesOfAGroupAndOfThePositions()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        Dim atSymbols() As tSymbol = Nothing
        modUtilityMain.goWorld.GetAllSymbols(atSymbols)
        Dim tSymbol As tSymbol = atSymbols.First(Function(t) Len(t.sGroup) > 0)
        Dim sBooks As String = Path.Combine(msDir, "ChartBooks")
        If Directory.Exists(sBooks) Then Directory.Delete(sBooks, True)
        Dim nErrors As Integer = LoggedErrors().Length

        ' Focus list: the right button on a row's group opens the list's popup; Create Chart Page
        ' makes a page of the group's symbols, each charted.
        Dim oList As DataGridView = CType(oMain.Controls.Find("FocusList", True)(0), DataGridView)
        Dim nRow As Integer = oList.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Symbol").Value) = tSymbol.sSymbol).Index
        GetType(DataGridView).GetMethod("OnCellMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oList,
            {New DataGridViewCellMouseEventArgs(0, nRow, 1, 1, New MouseEventArgs(MouseButtons.Right, 1, 1, 1, 0))})
        Dim oCreate As ToolStripItem = PopupItem(oMain, "mnuPopupFLCreateChartBook")
        Assert.True(oCreate.Enabled)
        Dim nCharts As Integer = OpenForms(Of IxvoNix.frmDirectX)().Count
        oCreate.PerformClick()
        oCreate.Owner.Hide()
        Assert.StartsWith(tSymbol.sSymbol & ",", File.ReadAllText(Path.Combine(sBooks, tSymbol.sGroup, "Charts.txt")))
        Assert.Equal(nCharts + atSymbols.Count(Function(t) t.sGroup = tSymbol.sGroup), OpenForms(Of IxvoNix.frmDirectX)().Count)
        ' Positions: a page of the open positions' symbols (none are open).
        PopupItem(oMain, "mnuPopupPositionsCreateChartBook").PerformClick()
        Assert.True(Directory.Exists(Path.Combine(sBooks, "Positions")))
        Assert.Equal("", LoggedErrors().Substring(nErrors))
    End Sub

End Class
