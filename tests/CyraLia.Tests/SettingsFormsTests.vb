' Drives the Options, Data Settings and Import Settings dialogs and the seasonality window through
' the calls their callers use. Each test then checks that the dialog closed or hid, what it
' listed, the files it copied or the grid it filled. Modal dialogs get their user actions through
' WhenShown, registered before the call that shows them, and any message box raised on the way is
' answered inside that action. The import tests build a prior install folder and an App Paths
' registry key pointing to it, and they delete the key in a Finally block. The seasonality tests
' feed made daily bars for one symbol into the process layer before opening the window.
Imports System.IO
Imports CyraLia

''' <summary>
''' The settings dialogs the main menu opens (Options, Data Settings, Import Settings) and the
''' seasonality window: each opens as its caller opens it and its buttons act.
''' </summary>
Public Class SettingsFormsTests

    ''' <summary>Options: OK validates and saves the options, and closes.</summary>
    <Fact>
    Public Sub OptionsOkSavesAndCloses()
        NewFolder()
        ' The OmniData batch download the start makes (not the current feed).
        goOmniDataBatchDownload = MadeObject(Of IOmniDataBatchDownload).Make()
        Dim bClosed As Boolean
        Dim sMessage As String = Nothing
        WhenShown(Of frmOptions)(Sub(f)
                                     ' This handler is registered inside the Options action, so it
                                     ' covers only boxes raised by the OK click; the texts of the
                                     ' box's controls are joined with a bar so that they can be
                                     ' reported if the dialog stays open.
                                     WhenShown("MessageBoxForm", Sub(m)
                                                                     sMessage = String.Join("|", m.Controls.Cast(Of Control).Select(Function(c) c.Text))
                                                                     m.Close()
                                                                 End Sub)
                                     Ctl(Of Button)(f, "cmdOK").PerformClick()
                                     ' Read right after the click, before ShowVB6 returns: a
                                     ' hidden form or a DialogResult of OK both count as closed.
                                     bClosed = Not f.Visible OrElse f.DialogResult = DialogResult.OK
                                 End Sub)
        Using oForm As New frmOptions
            oForm.ShowVB6()
        End Using
        ' The failure text carries the captured message box text and the error log, to show why OK
        ' did not close the form.
        Assert.True(bClosed, sMessage & LoggedErrors())
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>Data Settings: the data services the plug-ins list; Cancel leaves them.</summary>
    <Fact>
    Public Sub DataSettingsListTheServices()
        NewFolder()
        ' Starting at -1 means the later check of at least 0 proves that the action ran and read
        ' the combo; an empty list still passes.
        Dim nServices As Integer = -1
        WhenShown(Of frmDataSettings)(Sub(f)
                                          nServices = Ctl(Of ComboBox)(f, "cmbDataServices").Items.Count
                                          Ctl(Of Button)(f, "cmdCancel").PerformClick()
                                      End Sub)
        Using oForm As New frmDataSettings
            ' The action only counts the cmbDataServices items and cancels, so these Initialize
            ' arguments only need to let the form open.
            oForm.Initialize("", "", "", "None", False)
            oForm.ShowDialog()
        End Using
        Assert.True(nServices >= 0, LoggedErrors())
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>Import Settings: with no earlier version installed nothing can be imported; Cancel imports nothing.</summary>
    <Fact>
    Public Sub ImportSettingsWithNoEarlierVersion()
        NewFolder()
        Using oForm As New frmImportSettings
            ' In a fresh folder no prior product is found, so Initialize returns False; the form
            ' is still shown and cancelled to test that path.
            Assert.False(oForm.Initialize(True, True))
            WhenShown(Of frmImportSettings)(Sub(f) Ctl(Of Button)(f, "cmdCancel").PerformClick())
            Dim bData, bProfiles, bStrategies, bPortfolio, bTemplates, bPlans, bScripts, bNotes As Boolean
            ' DisplayForm fills eight Booleans by reference; after Cancel, profiles, strategies,
            ' portfolio and templates must all be False, and the other four are not checked.
            oForm.DisplayForm(bData, bProfiles, bStrategies, bPortfolio, bTemplates, bPlans, bScripts, bNotes)
            Assert.False(bProfiles Or bStrategies Or bPortfolio Or bTemplates)
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>Import Settings from an earlier version without a portfolio: Import still copies the chart templates and hides the dialog.</summary>
    <Fact>
    Public Sub ImportSettingsWithoutAnEarlierPortfolio()
        NewFolder()
        ' The prior folder holds an empty executable, a copy of the current options file and a
        ' chart template renamed Earlier.vtd, so its arrival in the current templates folder can
        ' be told apart from the Default template.
        Dim sPrior As String = Path.Combine(msDir, "Prior")
        Directory.CreateDirectory(Path.Combine(sPrior, "ChartTemplates"))
        File.WriteAllText(Path.Combine(sPrior, "VelmeVik100.exe"), "")
        File.Copy(Path.Combine(msDir, "VelmeVik.otd"), Path.Combine(sPrior, "VelmeVik.otd"))
        File.Copy(Path.Combine(msDir, "ChartTemplates", "Default.vtd"), Path.Combine(sPrior, "ChartTemplates", "Earlier.vtd"))
        ' The dialog is expected to find the prior product through this App Paths key. Creating a
        ' key under LocalMachine needs write access to that hive.
        Const KEY As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\VelmeVik100.exe"
        Using oKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(KEY)
            oKey.SetValue("Path", sPrior)
        End Using
        Dim bHidden As Boolean
        Try
            Using oForm As New frmImportSettings
                ' With the key in place, Initialize returns True because a prior product is found.
                Assert.True(oForm.Initialize(False, True))
                WhenShown(Of frmImportSettings)(Sub(f)
                                                    ' The product is chosen by its item text, which is
                                                    ' expected to match the executable's name without
                                                    ' .exe. Portfolio is ticked although the prior
                                                    ' folder has none, to show that Import still goes on
                                                    ' to the templates.
                                                    Ctl(Of ComboBox)(f, "cmbProduct").SelectedItem = "VelmeVik100"
                                                    Ctl(Of CheckBox)(f, "chkPortfolio").Checked = True
                                                    Ctl(Of CheckBox)(f, "chkChartTemplates").Checked = True
                                                    Ctl(Of Button)(f, "cmdImport").PerformClick()
                                                    ' Read right after the click, Import is expected to
                                                    ' have hidden the dialog; if it has not, the action
                                                    ' hides it so that the dialog is not left open.
                                                    bHidden = Not f.Visible
                                                    If f.Visible Then f.Hide()
                                                End Sub)
                Dim bData, bProfiles, bStrategies, bPortfolio, bTemplates, bPlans, bScripts, bNotes As Boolean
                oForm.DisplayForm(bData, bProfiles, bStrategies, bPortfolio, bTemplates, bPlans, bScripts, bNotes)
            End Using
        Finally
            ' The key is deleted whether or not the dialog threw, so a failed run does not leave
            ' the prior product registered for later tests.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKey(KEY)
        End Try
        Assert.True(bHidden, LoggedErrors())
        ' The template keeps its name, Earlier.vtd, in the current templates folder.
        Assert.True(File.Exists(Path.Combine(msDir, "ChartTemplates", "Earlier.vtd")))
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>The seasonality module's window opens on a symbol and closes (saving the module's settings).</summary>
    <Fact>
    Public Sub SeasonalityWindowOpensAndCloses()
        ' The folder is made with a daily period at compression 1, to match the bars fed below.
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        Dim oModule As New CSeasonalityModule
        goGlobals.goSeasonalityModule = oModule
        oModule.LoadSettings()
        oModule.Initialize(0)
        ' Three years of made daily bars: the closes rise in every month but fall in June.
        Dim colDates As New List(Of Date), colClose As New List(Of Single)
        Dim fClose As Single = 100
        ' 1090 calendar days starting on a Monday, less weekends, give 780 bars. Each June bar
        ' lowers the close by 0.5 and every other bar raises it by 0.1, so the roughly 22 June
        ' bars in a year lose about 11 while the rest gain about 24.
        For nDay As Integer = 0 To 1089
            Dim dDay As Date = #1/4/2021#.AddDays(nDay)
            If dDay.DayOfWeek = DayOfWeek.Saturday OrElse dDay.DayOfWeek = DayOfWeek.Sunday Then Continue For
            fClose += If(dDay.Month = 6, -0.5F, 0.1F)
            colDates.Add(dDay)
            colClose.Add(fClose)
        Next
        Dim afClose() As Single = colClose.ToArray(), nBars As Integer = afClose.Length
        ' Open interest is an all-zero array of the same length as the closes.
        Dim afOpenInt(nBars - 1) As Single
        Dim oData As VTProcess110.CRTData = VTProcess110.modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        ' Each bar's high is 1 above its close and its low 1 below, the same closes array is
        ' passed twice, and volume is a flat 1000.
        oData.OnDataChange(enuPeriodicity.enuPeriodDaily, 1, nBars, colDates.ToArray(), afClose, afClose.Select(Function(f) f + 1).ToArray(), afClose.Select(Function(f) f - 1).ToArray(), afClose, afClose.Select(Function(f) 1000.0F).ToArray(), afOpenInt, True, False)
        ' ShowUI returns with the window still open, so after one DoEvents the test finds it among
        ' Application.OpenForms.
        oModule.ShowUI("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)
        Application.DoEvents()
        Dim oForm As frmSeasonality = Application.OpenForms.OfType(Of frmSeasonality)().FirstOrDefault()
        Assert.True(oForm IsNot Nothing, LoggedErrors())
        Assert.Equal("Seasonality", oForm.Text)
        ' The seasonality of the symbol is listed, June apart from the other months.
        Dim grdSeasonality As DataGridView = Nth(Of DataGridView)(oForm, 0)
        ' At least one row shows that the fed bars reached the window.
        Assert.True(grdSeasonality.Rows.Count > 0, LoggedErrors())
        Ctl(Of Button)(oForm, "cmdClose").PerformClick()
        ' DoEvents lets the close finish before OpenForms is checked.
        Application.DoEvents()
        Assert.Empty(Application.OpenForms.OfType(Of frmSeasonality)())
    End Sub

    ''' <summary>Day of Month: in a month that begins on a weekend (October 2022) the 1st and 2nd stay empty and Monday the 3rd holds its yield.</summary>
    <Fact>
    Public Sub SeasonalityDaysStayInTheirColumns()
        NewFolder(New CPeriod(enuPeriodicity.enuPeriodDaily, 1))
        Dim oModule As New CSeasonalityModule
        goGlobals.goSeasonalityModule = oModule
        oModule.LoadSettings()
        oModule.Initialize(0)
        ' Period is Shared, so every module sees day-of-month mode until the Finally block resets
        ' it to -1 for later tests.
        CSeasonalityModule.Period = enuSeasonalityPeriodicity.enuSeasonalityDayOfMonth
        Dim colDates As New List(Of Date), colClose As New List(Of Single)
        ' 701 days of weekday bars, each close 0.1 higher than the one before; the range covers
        ' the checked month, which starts on a weekend.
        For nDay As Integer = 0 To 700
            Dim dDay As Date = #3/1/2021#.AddDays(nDay)
            If dDay.DayOfWeek = DayOfWeek.Saturday OrElse dDay.DayOfWeek = DayOfWeek.Sunday Then Continue For
            colDates.Add(dDay)
            colClose.Add(100 + colDates.Count * 0.1F)
        Next
        Dim afClose() As Single = colClose.ToArray(), nBars As Integer = afClose.Length
        Dim oData As VTProcess110.CRTData = VTProcess110.modMain.goDataServer.GetReference("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        oData.OnDataChange(enuPeriodicity.enuPeriodDaily, 1, nBars, colDates.ToArray(), afClose, afClose, afClose, afClose, afClose.Select(Function(f) 1000.0F).ToArray(), New Single(nBars - 1) {}, True, False)
        Try
            oModule.ShowUI("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)
            Application.DoEvents()
            Dim oForm As frmSeasonality = Application.OpenForms.OfType(Of frmSeasonality)().Single()
            ' The row is found where its first cell equals the month formatted as MMM yyyy in the
            ' current culture; Single fails if no row or more than one row matches.
            Dim oRow As DataGridViewRow = Nth(Of DataGridView)(oForm, 0).Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells(0).Value) = Format(#10/1/2022#, "MMM yyyy"))
            ' Day columns are named with two digits, and a day with no bar holds DBNull: days 1
            ' and 2 fall on the weekend, so only day 3 should hold a value.
            Dim abEmpty() As Boolean = {IsDBNull(oRow.Cells("01").Value), IsDBNull(oRow.Cells("02").Value), IsDBNull(oRow.Cells("03").Value)}
            ' The form is closed before the assert, so a failing assert does not leave it open.
            oForm.Close()
            Assert.Equal({True, True, False}, abEmpty)
        Finally
            CSeasonalityModule.Period = CType(-1, enuSeasonalityPeriodicity)
        End Try
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
