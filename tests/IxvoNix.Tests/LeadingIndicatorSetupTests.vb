Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The easy setups: Edit > Setups duplicates one; Edit > Add Leading Indicator chooses the shipped
''' one (EZ: green where the close is above the open), which the focus list's Setup column shows.
''' </summary>
Public Class LeadingIndicatorSetupTests

    ''' <summary>The editor's control of that field (its controls carry no names).</summary>
    Private Shared Function Field(Of T)(ByVal oForm As Form, ByVal sName As String) As T
        Return CType(oForm.GetType().GetProperty(sName, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(oForm), T)
    End Function

    <Fact>
    Public Sub DuplicateCopiesTheSetupUnderTheNameGiven()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Dim asSetups() As String = Nothing
        ChooseWithDialog(Of Form)(Item("mnuEditSetups"),
            Sub(oEditor)
                Dim oSetups As ListBox = Field(Of ListBox)(oEditor, "lstSetups")
                oSetups.SelectedIndex = oSetups.FindStringExact("EZ")
                ' The name asked for: the one offered, "EZ 2".
                WhenShown(Function(f) f.Text = "Duplicate Setup", Sub(f) Controls(f).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK").PerformClick())
                Field(Of Button)(oEditor, "cmdDuplicate").PerformClick()
                asSetups = oSetups.Items.Cast(Of String)().ToArray()
                Field(Of Button)(oEditor, "cmdOK").PerformClick()
            End Sub)

        Assert.Contains("EZ 2", asSetups)
        ' Saved, and the program's setups (reloaded from their folder) hold it: EZ's column and rule.
        Assert.True(File.Exists(Path.Combine(msDir, "EasySetups", "EZ 2.ez.txt")))
        Dim oCopy As IEasySetup = modUtilityMain.goEasySetupManager.Setup("EZ 2")
        Dim oColumn As CyraLia.CEasySetupColumn = CType(oCopy.Columns.Single(), CyraLia.CEasySetupColumn)
        Assert.Equal(CyraLia.CEasySetupManager.CURRENT_TIMEFRAME, oColumn.Timeframe)
        Assert.Equal("Close > Open", oColumn.Rules.Cast(Of CyraLia.CEasySetupColorRule)().Single().Formula)
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    ''' <summary>
    ''' The setup chosen as the leading indicator shows in the focus list's Setup column: its square
    ''' green on a symbol whose last bar closed above its open (a made one, RISE), empty on the
    ''' example's symbols (their last bars closed below), its tip naming the setup and its rule.
    ''' </summary>
    <Fact>
    Public Sub TheSetupChosenAsTheLeadingIndicatorShowsInTheFocusList()
        Program.Main()
        Converted().mnuFileOpenProfileClick("Default")
        Dim sErrors As String = LoggedErrors()
        Dim asBars() As String = File.ReadAllLines(Path.Combine(msDir, "Data", "ACME.csv"))
        Dim asLast() As String = asBars.Last().Split(","c)
        asBars(asBars.Length - 1) = String.Join(",", asLast(0), asLast(1), asLast(5), asLast(3), asLast(4), asLast(2), asLast(6))
        File.WriteAllLines(Path.Combine(msDir, "Data", "RISE.csv"), asBars)
        Dim bGroup, bExists As Boolean
        goWorld.AddSymbol("RISE", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Rise Made", "RISE", "Made", 0, "CSV", "Data\RISE.csv", bGroup, bExists, True)
        Try
            ChooseWithDialog(Of Form)(Item("mnuEditNewLeadingIndicator"),
                Sub(oEditor)
                    Dim oDefault As ComboBox = Field(Of ComboBox)(oEditor, "cmbDefault")
                    oDefault.SelectedIndex = oDefault.FindStringExact("EZ")
                    Field(Of CheckBox)(oEditor, "chkUseDefault").Checked = True
                    Field(Of Button)(oEditor, "cmdOK").PerformClick()
                End Sub)
            Assert.Equal("EZ", modUtilityMain.goEasySetupManager.DefaultSetup)

            ' Add Column > Visual > Setup.
            Converted().mnuPopupColumnsSetupClick()
            Dim oGrid As DataGridView = CType(Program.Main().Controls.Find("FocusList", True)(0), DataGridView)
            Dim fnSquare = Function(sSymbol As String) As Integer
                               Dim oCell As DataGridViewCell = oGrid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Symbol").Value) = sSymbol).Cells("Setup")
                               Dim anColors() As Integer = Nothing, abCurrent() As Boolean = Nothing
                               If modUtilityMain.goEasySetupManager.ExtractDrawInfo(goGlobals.MainPeriodicity, goGlobals.MainCompression, CStr(oCell.Value), anColors, abCurrent) <> 1 Then Return -2
                               Return anColors(0)
                           End Function
            ' EZ's rule on each symbol's last bar: green (the palette's second colour) where it closed above its open.
            Dim nGreen As Integer = modUtilityMain.goEasySetupManager.GetColorGDI(2)
            Dim fnExpected = Function(sSymbol As String) As Integer
                                 Dim afBar() As Double = File.ReadAllLines(Path.Combine(msDir, "Data", sSymbol & ".csv")).Last().Split(","c).Skip(2).Select(Function(s) Double.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray()
                                 Return If(afBar(3) > afBar(0), nGreen, -1)
                             End Function
            Dim asSymbols() As String = {"ACME", "BOLT", "RISE"}
            Assert.True(WaitFor(Function() asSymbols.All(Function(s) fnSquare(s) = fnExpected(s)), 20), String.Join(" ", asSymbols.Select(Function(s) s & ":" & fnSquare(s))) & LoggedErrors())
            Assert.Equal(nGreen, fnSquare("RISE"))

            ' Drawn so: RISE's square in the rule's green, with its tip.
            oGrid.Refresh()
            Dim oRow As DataGridViewRow = oGrid.Rows.Cast(Of DataGridViewRow)().First(Function(r) CStr(r.Cells("Symbol").Value) = "RISE")
            Dim oBounds As Rectangle = oGrid.GetCellDisplayRectangle(oGrid.Columns("Setup").Index, oRow.Index, False)
            Using oImage As New Bitmap(oGrid.Width, oGrid.Height)
                oGrid.DrawToBitmap(oImage, New Rectangle(0, 0, oGrid.Width, oGrid.Height))
                Assert.Equal(ColorTranslator.FromWin32(nGreen).ToArgb(), oImage.GetPixel(oBounds.X + oBounds.Height \ 2, oBounds.Y + oBounds.Height \ 2).ToArgb())
            End Using
            Assert.StartsWith("EZ (", oRow.Cells("Setup").ToolTipText)
            Assert.EndsWith(",Close > Open)", oRow.Cells("Setup").ToolTipText)
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            Converted().mnuPopupColumnsSetupClick()
            goWorld.RemoveSymbol("RISE", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, "Made", True)
        End Try
    End Sub

End Class
