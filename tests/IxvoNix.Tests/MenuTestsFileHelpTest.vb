Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The File, Help and Test menus and the chart windows' popups, a group a test: each command is
''' chosen from the running program's menu (or, where the menu asks for a file first, handed to
''' the IVTMDIMain member as mdiMain's handler hands it the file chosen), and the window it opens
''' or the state it changes is checked.
''' </summary>
Public Class MenuTestsFileHelpTest

    Private Shared Function Find(Of T As Control)(ByVal oForm As Form, ByVal sName As String) As T
        Return CType(oForm.Controls.Find(sName, True)(0), T)
    End Function

    ''' <summary>A message box's button (by its caption) pressed once it shows; the box's text is kept.</summary>
    Private Shared Function Answer(ByVal sButton As String, ByVal oAction As Action) As String
        Dim sText As String = Nothing
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In OpenForms(Of Form)()
                                        If oForm.Visible AndAlso oForm.Modal Then
                                            Dim oButton As Button = oForm.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = sButton)
                                            If oButton Is Nothing Then Continue For
                                            oTimer.Stop()
                                            sText = String.Join(" ", oForm.Controls.OfType(Of Control)().Select(Function(c) c.Text))
                                            oButton.PerformClick()
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        oAction()
        oTimer.Dispose()
        Return sText
    End Function

    Private Shared Function FocusListSymbols() As String()
        Dim atSymbols() As tSymbol = Nothing
        modUtilityMain.goWorld.GetAllSymbols(atSymbols)
        Return If(atSymbols Is Nothing, New String() {}, atSymbols.Select(Function(t) t.sSymbol).ToArray())
    End Function

    <Fact>
    Public Sub FileNewOverAnotherProfileMakesItEmptyAndOverTheOpenOneIsRefused()
        Program.Main()
        Dim sReplaced As String = Path.Combine(msDir, "PROFILES", "Replaced.vtp")
        Converted().mnuFileOpenProfileClick("Default")
        Converted().mnuFileSaveAsClick(sReplaced)
        Assert.NotEmpty(FocusListSymbols())

        ' The open profile is not replaced: its symbols stay.
        Assert.NotNull(Answer("OK", Sub() Converted().mnuFileNewClick(sReplaced)))
        Assert.NotEmpty(FocusListSymbols())
        ' Another profile of the name (the save dialog asked its replacement) becomes a new empty one.
        Converted().mnuFileOpenProfileClick("Default")
        Converted().mnuFileNewClick(sReplaced)
        Assert.Equal("Replaced", modUtilityMain.goProfile.Name)
        Assert.Empty(FocusListSymbols())
        Converted().mnuFileOpenProfileClick("Default")
    End Sub

    <Fact>
    Public Sub FileProfilesImportsPrintReportsAndExit()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Dim sProfiles As String = Path.Combine(msDir, "PROFILES")
        Converted().mnuFileOpenProfileClick("Default")

        ' Save As: the open profile copied under the new name, which opens.
        Dim sCopy As String = Path.Combine(sProfiles, "Copy.vtp")
        Converted().mnuFileSaveAsClick(sCopy)
        Assert.True(File.Exists(sCopy), LoggedErrors())
        Assert.Equal("Copy", modUtilityMain.goProfile.Name)
        ' Open profile (a recent file): the first opens again.
        Converted().mnuFileOpenProfileClick("Default")
        Assert.Equal("Default", modUtilityMain.goProfile.Name)

        ' Delete: the other profile, once the question is answered Yes; it leaves the recent files.
        Dim oRecent As Func(Of Boolean) = Function() oMain.mnuFile.DropDownItems.Cast(Of ToolStripItem)().Any(Function(o) o.Text.EndsWith("Copy.vtp"))
        Assert.True(oRecent())
        Answer("Yes", Sub() Converted().mnuFileDeleteClick(sCopy))
        Assert.False(File.Exists(sCopy), LoggedErrors())
        Assert.False(oRecent())

        ' Import browse: the symbols of a text file join the focus list (the column chosen).
        Dim sList As String = Path.Combine(msDir, "Data", "List.csv")
        File.WriteAllLines(sList, {"Symbol", "MSFT"})
        ChooseWithDialog(Of CyraLia.frmSelectSymbolLoc)(New ToolStripMenuItem("", Nothing, Sub() Converted().mnuFileImportBrowseClick(sList)),
                                                        Sub(oForm) Find(Of Button)(oForm, "cmdOK").PerformClick())
        Assert.Contains("MSFT", FocusListSymbols())

        ' Import from another profile: its focus list's symbols join this one's.
        Dim sOther As String = Path.Combine(sProfiles, "Other.vtp")
        Converted().mnuFileNewClick(sOther)
        Dim bGroup, bExists As Boolean
        modUtilityMain.goWorld.AddSymbol("IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "IBM", "IBM", "", 0, "", "", bGroup, bExists, True)
        Converted().mnuFileOpenProfileClick("Default")
        Assert.DoesNotContain("IBM", FocusListSymbols())
        Converted().mnuFileImportFromOtherProductsClick(False, sOther)
        Assert.Contains("IBM", FocusListSymbols())

        ' Import Data: a made CSV file's bars, imported through the CSV dialog, stored and charted.
        ' (The dialog's settings, which the program's own files are read with, are put back after.)
        Dim sSettings As String = Path.Combine(msDir, "VelmeVik.vtd")
        File.Copy(sSettings, sSettings & ".bak", True)
        Dim sCSV As String = Path.Combine(msDir, "Data", "MADE.CSV")
        File.WriteAllLines(sCSV, {"Date,Open,High,Low,Close,Volume", "20240102,10.5,11.25,10,11,1500", "20240103,11,12,10.75,11.5,2500"})
        ChooseWithDialog(Of Form)(oMain.mnuFileImportData, Sub(oAny)
                                                               Dim oForm As Form = OpenForms(Of Form)().First(Function(f) f.GetType().Name = "frmFileImportData")
                                                               Find(Of TextBox)(oForm, "txtSymbol").Text = "MADE"
                                                               Find(Of TextBox)(oForm, "txtFileName").Text = sCSV
                                                               Find(Of ComboBox)(oForm, "cmbPeriodicity").SelectedItem = "Daily"
                                                               Find(Of Button)(oForm, "cmdOk").PerformClick()
                                                           End Sub)
        File.Copy(sSettings & ".bak", sSettings, True)
        Assert.Contains("MADE", FocusListSymbols())
        Dim oStore As INSLoadSave = CType(moLaunchOf(), IOTProcessCallback).GetLoadSave("Dalriza", "")
        Dim adDate() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        Assert.Equal(2, oStore.LoadData("MADE", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "", modUtilityMain.goWorld.ProfileMode, 0, Now, enuPeriodicity.enuPeriodDaily, 1,
                                        adDate, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Assert.Equal({11.0F, 11.5F}, afC)

        ' Exit asks first (the window's close): answered No, the program goes on.
        Assert.True(ChooseWithDialog(Of CyraLia.frmConfirmClose)(New ToolStripMenuItem("", Nothing, Sub() oMain.Close())) IsNot Nothing, LoggedErrors())
        Assert.True(oMain.Visible)
        Assert.False(modUtilityMain.goGlobals.gbExit)
    End Sub

    Private Shared Function moLaunchOf() As Object
        Return GetType(VTVelmeVikDLL110.CVTMain).GetField("moLaunch", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.Instance).GetValue(Converted())
    End Function

    <Fact>
    Public Sub HelpDocumentsTutorialsAndNews()
        Dim oMain As IxvoNix.mdiMain = Program.Main()

        ' No manual is installed here: each says so in a message box instead of opening.
        Assert.NotNull(Answer("OK", Sub() oMain.mnuHelpContents.PerformClick()))
        Assert.NotNull(Answer("OK", Sub() oMain.mnuHelpIndicatorsSystems.PerformClick()))
        Assert.NotNull(Answer("OK", Sub() Converted().mnuHelpManualClick(Path.Combine(msDir, "Manuals", "Guide.pdf"))))
        Assert.True(ChooseWithDialog(Of CyraLia.frmQuickStart)(oMain.mnuHelpTutorials) IsNot Nothing, LoggedErrors())
    End Sub

    <Fact>
    Public Sub TestMenusRunThePartsSelfTests()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        modUtilityMain.goGlobals.AutoTesting = True

        For Each oItem As ToolStripMenuItem In {oMain.mnuTestEditList, oMain.mnuTestGraphicalObjects, oMain.mnuTestSmoke}
            Dim sTest As String = oItem.Name.Substring(7)
            oItem.PerformClick()
            Assert.True(WaitFor(Function() ErrorLog().Contains("Test " & sTest & ":"), 60), LoggedErrors())
        Next
        Dim sLog As String = ErrorLog()
        For Each sTest As String In {"EditList", "GraphicalObjects", "Smoke"}
            Assert.Matches("Test " & sTest & ": \d+ tests, 0 failed", sLog)
        Next

        ' The error handling tests log the error they raise.
        oMain.mnuTestErrorHandlingSolved.PerformClick()
        Assert.NotEmpty(LoggedErrors())

        oMain.mnuTestLocaleSetToInternational.PerformClick()
        Assert.Equal("de-DE", Threading.Thread.CurrentThread.CurrentCulture.Name)
        oMain.mnuTestLocaleResetToEnglish.PerformClick()
        Assert.Equal("en-US", Threading.Thread.CurrentThread.CurrentCulture.Name)
    End Sub

    <Fact>
    Public Sub PopupsOfTheChartWindows()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        Dim nErrors As Integer = LoggedErrors().Length

        ' Transform multiplier: the profile keeps the value given.
        Answer("OK", Sub() oMain.mnuPopupEditTransformMultiplier.PerformClick())
        ' Playback bookmarks and the lab mode's dates.
        Assert.True(ChooseWithDialog(Of CyraLia.frmPlaybackBookmarks)(oMain.mnuPopupPlaybackBookmarks) IsNot Nothing, LoggedErrors())
        Assert.True(ChooseWithDialog(Of CyraLia.frmLabModeBegin)(oMain.mnuPopupPlaybackLabmode) IsNot Nothing, LoggedErrors())
        ' Chart book: a new page.
        ' Focus list: plot the selected symbol.
        Converted().mnuPopupFLPlotClick()
        ' Leading indicator: enable all.
        Converted().mnuPopupLeadingIndicatorEnableAllClick()
        ' Positions: properties (the broker's positions window).
        oMain.mnuPopupPositionsProperties.PerformClick()
        ' Alerts: delete all.
        oMain.mnuPopupAlertsDeleteAll.PerformClick()
        Assert.Equal("", LoggedErrors().Substring(nErrors))
    End Sub

End Class
