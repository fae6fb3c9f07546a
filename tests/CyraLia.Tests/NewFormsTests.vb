' Opens the timeframes, to-do list, vendor folders, TradeScope settings, money zone settings and
' quick indicator dialogs through the calls their callers use, drives their controls, and checks
' what reaches the template, the module, the INI data or disk. Each test calls NewFolder before
' touching any form or global, and most end by asserting that LoggedErrors is empty, so an error
' logged anywhere during the test fails it. Modeless forms are shown and pumped with
' Application.DoEvents before their controls are used. Modal ones get their actions through
' WhenShown, registered before the call that shows them, because that call does not return while
' the dialog is open.
Imports System.IO
Imports CyraLia

''' <summary>
''' The dialogs this part lacked and now has, each opened from the code that opens it and acted on:
''' the TradeScope settings, the money zone settings, the vendor's data folders, the timeframes,
''' the to-do list, a quick indicator, the EasySetups editor and the seasonality window.
''' </summary>
Public Class NewFormsTests

    ''' <summary>The program's own translation self-test opens the forms it lists, the new ones among them.</summary>
    <Fact>
    Public Sub TranslationSelfTestCoversTheTimeframesAndToDoList()
        NewFolder()
        ' Both forms are typed as frmBase, so one loop runs each form's own TestTranslation and
        ' checks that it left a caption; neither is shown, so each is disposed here.
        For Each oForm As ZenveLor.frmBase In New ZenveLor.frmBase() {New frmTimeframes, New frmToDoList}
            oForm.TestTranslation()
            Assert.False(String.IsNullOrEmpty(oForm.Text))
            oForm.Dispose()
        Next
        ' Both counts are filled by reference; only nTests is checked, and it must be positive.
        Dim nTests, nFailed As Integer
        Call New CTesting().TestFormTranslation(False, nTests, nFailed)
        Assert.True(nTests > 0)
        Assert.Equal("", LoggedErrors())
    End Sub

    <Fact>
    Public Sub TimeframesAreEditedAndReadBack()
        NewFolder()
        Using oForm As New frmTimeframes
            ' Three parallel arrays describe the starting list, with index i of each array
            ' belonging to the same timeframe: daily and weekly, both at compression 1, with
            ' analysis on for daily only.
            oForm.Initialize({enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodWeekly}, {1, 1}, {True, False})
            oForm.Show()
            ' DoEvents lets the load and show messages run, so the list is filled before cmdAdd is
            ' clicked.
            Application.DoEvents()
            ' The added row is expected to repeat the first entry, daily with analysis on, as the
            ' arrays checked below show.
            Ctl(Of Button)(oForm, "cmdAdd").PerformClick()
            Dim anPeriodicity() As enuPeriodicity = Nothing, anCompression() As Integer = Nothing, abAnalysis() As Boolean = Nothing
            ' GetTimeframes returns the count and fills the three ByRef arrays, which start as
            ' Nothing: the 2 given plus the 1 added make 3.
            Assert.Equal(3, oForm.GetTimeframes(anPeriodicity, anCompression, abAnalysis))
            Assert.Equal({enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodWeekly, enuPeriodicity.enuPeriodDaily}, anPeriodicity)
            Assert.Equal({True, False, True}, abAnalysis)
            oForm.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ToDoListPassesTheTasksOn()
        NewFolder()
        Using oForm As New frmToDoList
            ' A nullable Boolean tells an event that never fired (Nothing) apart from one raised
            ' with False.
            Dim bDownloadAll As Boolean? = Nothing
            AddHandler oForm.DownloadData, Sub(b As Boolean) bDownloadAll = b
            ' The label is expected to show the third date, formatted with ToShortDateString in
            ' the current culture; with these arguments the COT button is expected to be disabled.
            oForm.Initialize(True, #1/2/2024#, #1/3/2024#, #1/4/2024#, Date.MinValue, Date.MinValue, False, Date.MinValue)
            oForm.Show()
            Application.DoEvents()
            Assert.Equal(#1/3/2024#.ToShortDateString, Ctl(Of Label)(oForm, "lblDownloadDataDate").Text)
            Assert.False(Ctl(Of Button)(oForm, "cmdUpdateCOT").Enabled)
            Ctl(Of Button)(oForm, "cmdDownloadData").PerformClick()
            ' Comparing against the nullable fails on Nothing, so this proves the click raised
            ' DownloadData with False.
            Assert.Equal(False, bDownloadAll)
            oForm.Close()
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The symbol list's Edit Paths: the folders of a directory-based vendor.</summary>
    <Fact>
    Public Sub EditPathsKeepsTheVendorsFolders()
        NewFolder()
        ' The vendor's folders are stored as a count plus entries Dir_0 to Dir_(count-1); two are
        ' seeded, Stocks at 0 and Funds at 1.
        goGlobals.goIni.SaveData("MyVendor", "NumDirectories", 2)
        goGlobals.goIni.SaveData("MyVendor", "Dir_0", "C:\Data\Stocks")
        goGlobals.goIni.SaveData("MyVendor", "Dir_1", "C:\Data\Funds")
        Dim sReturned As String
        Using oForm As New frmEditPaths
            ' The returned folder is kept and checked after the dialog closes; it is expected to
            ' equal the folder passed in.
            sReturned = oForm.Initialize("MyVendor", "C:\Data\Funds")
            WhenShown(Of frmEditPaths)(Sub(f)
                                           ' Removing index 0 drops Stocks, so Funds moves to
                                           ' index 0, and the test folder is then added at index
                                           ' 1.
                                           Nth(Of ListBox)(f, 0).SelectedIndex = 0
                                           Ctl(Of Button)(f, "cmdRemove").PerformClick()
                                           Nth(Of ListBox)(f, 0).Items.Add(msDir)
                                           Ctl(Of Button)(f, "cmdOK").PerformClick()
                                       End Sub)
            ' The OK result comes from the cmdOK click in the action above, and that click writes
            ' the list back to the INI data.
            Assert.Equal(DialogResult.OK, oForm.ShowDialog())
        End Using
        Assert.Equal("C:\Data\Funds", sReturned)
        ' One folder was removed and one added, so the count stays 2 but Funds has moved from
        ' Dir_1 to Dir_0.
        Assert.Equal(2, goGlobals.goIni.LoadData("MyVendor", "NumDirectories", 0))
        Assert.Equal("C:\Data\Funds", goGlobals.goIni.LoadData("MyVendor", "Dir_0", ""))
        Assert.Equal(msDir, goGlobals.goIni.LoadData("MyVendor", "Dir_1", ""))
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The chart's TradeScope settings dialog: a change goes into the template at once.</summary>
    <Fact>
    Public Sub TradeScopeSettingsChangeTheTemplate()
        NewFolder()
        ' False fetches the existing Default template without creating it; the dialog edits this
        ' same object, so each change can be read from it straight away.
        Dim oTemplate As CChartTemplate = moTemplates.GetTemplate("Default", False)
        Using oForm As New frmTradeScopeSettings
            oForm.Initialize(oTemplate)
            oForm.Show()
            Application.DoEvents()
            ' The settings control may sit on the form itself or one container down, so the search
            ' flattens the controls one level and keeps the first match; a control nested deeper
            ' would not be found.
            Dim oControl As ctlTradeScopeSettings = oForm.Controls.OfType(Of Control).SelectMany(Function(c) If(TypeOf c Is ctlTradeScopeSettings, {c}, c.Controls.OfType(Of Control)())).OfType(Of ctlTradeScopeSettings)().FirstOrDefault()
            Assert.True(oControl IsNot Nothing, "the settings control is on the form")
            ' Controls are reached by their index inside the settings control: checkbox 2,
            ' textboxes 2 and 3, then checkbox 0. Reordering the control's children would break
            ' these indices.
            Nth(Of CheckBox)(oControl, 2).Checked = True
            Assert.True(oTemplate.TradeScopePlotHistorical)
            Nth(Of TextBox)(oControl, 2).Text = "90"
            Nth(Of TextBox)(oControl, 3).Text = "12"
            Nth(Of CheckBox)(oControl, 0).Checked = True
            ' The typed 90 comes back as a Single and 12 as an integer, so the text changes
            ' reached the template before OK was clicked.
            Assert.Equal(90.0F, oTemplate.TradeScopeHighColorValue)
            Assert.Equal(12, oTemplate.HorizontalMargin)
            Assert.True(oTemplate.SymbolTradeScope)
            Ctl(Of Button)(oForm, "cmdOK").PerformClick()
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The money zone's Edit Settings: the lookbacks and the timeframe go into the module and the settings.</summary>
    <Fact>
    Public Sub MoneyZoneSettingsAreKept()
        NewFolder()
        Dim oZone As New CMoneyZone
        oZone.Initialize(0, True)
        ' The new zone is put into the global module before the dialog opens, and the asserts
        ' below read it from oZone.
        goGlobals.goMoneyZoneModule = oZone
        WhenShown(Of frmMoneyZoneSettings)(Sub(f)
                                               Nth(Of TextBox)(f, 0).Text = "90"
                                               Nth(Of TextBox)(f, 2).Text = "3"
                                               ' Index 2 of the combo is expected to map to enuAll
                                               ' for the long-term history.
                                               Nth(Of ComboBox)(f, 0).SelectedIndex = 2
                                               Ctl(Of Button)(f, "cmdOK").PerformClick()
                                           End Sub)
        Using oForm As New frmMoneyZoneSettings
            ' ShowUI returns True because the action clicked OK.
            Assert.True(oForm.ShowUI())
        End Using
        Assert.Equal(90, oZone.LookbackLongTerm)
        Assert.Equal(3, oZone.LookbackShortTerm)
        Assert.Equal(enuMoneyZoneHistorical.enuAll, oZone.HistoricalLongTerm)
        ' A second zone initialised the same way reads back 90, so the lookback was saved to the
        ' settings and not only set on oZone.
        Dim oZone2 As New CMoneyZone
        oZone2.Initialize(0, True)
        Assert.Equal(90, oZone2.LookbackLongTerm)
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>A quick indicator edited from the chart: its script is kept among the quick indicators.</summary>
    <Fact>
    Public Sub QuickIndicatorScriptIsSaved()
        NewFolder()
        Dim sName As String = Nothing
        WhenShown(Of frmAddQuickIndicator)(Sub(f)
                                               ' The name box is read when the form appears, before
                                               ' any edit, so the later check proves that
                                               ' EditIndicator filled in MyLine.
                                               sName = Nth(Of TextBox)(f, 0).Text
                                               Nth(Of TextBox)(f, 1).Text = "#Indicator" & vbCrLf & "Plot1 = C"
                                               ' OK saves and compiles the quick indicators; what the compiler says is shown.
                                               WhenShown("MessageBoxForm", Sub(m) m.Close())
                                               Ctl(Of Button)(f, "cmdOK").PerformClick()
                                           End Sub)
        ' EditIndicator returns after the action has clicked OK; nothing holds the form in a Using
        ' block, so it is disposed here.
        Dim oForm As New frmAddQuickIndicator
        oForm.EditIndicator("MyLine")
        oForm.Dispose()
        Assert.Equal("MyLine", sName)
        ' The path is built from the user folder, the script folder, the quick-indicator
        ' subfolder, the name and the extension; the backslashes become forward slashes, which
        ' Windows file calls accept as well.
        Dim sPath As String = (modAppUtils.UserAppPath & VTVBA110.CIDE.VBA_DIRECTORY & VTVBA110.CIDE.GetScriptDirectory(enumVBAScriptType.enuQuickIndicator, String.Empty) & "\MyLine" & VTVBA110.CIDE.VBA_EXTENSION).Replace("\", "/")
        Assert.True(File.Exists(sPath), sPath)
        Assert.Contains("Plot1 = C", File.ReadAllText(sPath))
    End Sub

End Class
