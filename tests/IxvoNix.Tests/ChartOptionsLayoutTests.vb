' Opens Edit > Chart Options from its menu item and works on the live form from a timer, since the
' command does not return while its modal form shows. ChartOptions hands the form to a callback
' and then closes it. The tests store what they saw in locals and assert after the form is gone;
' where they change state, they put it back. They cover the default-template check box, the layout
' of the Indicators tab, and switching an indicator on in its grid.
Imports System.Windows.Forms

''' <summary>Edit > Chart Options lays its plot tabs out as the designer means: the grid, and its buttons beside it.</summary>
Public Class ChartOptionsLayoutTests

    ''' <summary>Edit > Chart Options chosen; oSeen is given the options form (not another form a test left open).</summary>
    Private Shared Sub ChartOptions(ByVal oSeen As Action(Of Form))
        ' bDone is set only when the options form was handed over, which ends the wait early.
        ' nTicks counts ticks at 100 ms each.
        Dim bDone As Boolean, nTicks As Integer
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    ' A modal box standing in its place after 5 s is closed, so the command returns.
                                    nTicks += 1
                                    If nTicks > 50 Then
                                        oTimer.Stop()
                                        ' ToArray copies the list first, since closing a form
                                        ' changes Application.OpenForms during the loop.
                                        For Each oForm As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToArray()
                                            oForm.Close()
                                        Next
                                        Exit Sub
                                    End If
                                    For Each oForm As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                        ' The form is matched by its type name, since its class is
                                        ' not referenced from here.
                                        If oForm.Visible AndAlso oForm.GetType().Name = "frmChartOptions" Then
                                            oTimer.Stop()
                                            ' Finally sets bDone and closes the form even when the
                                            ' callback throws, so the command returns and the wait
                                            ' ends.
                                            Try
                                                oSeen(oForm)
                                            Finally
                                                bDone = True
                                                oForm.Close()
                                            End Try
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        ' The click runs the command, and the timer's ticks keep running while its modal form is
        ' shown.
        Item("mnuEditChartOptions").PerformClick()
        ' Waits up to 3 s. The result is not asserted; the tests check what the callback stored.
        WaitFor(Function() bDone, 3)
        oTimer.Dispose()
    End Sub

    ''' <summary>Default template unchecked leaves the manager with no default template (a new chart takes a plain one); checked, the template is the default again.</summary>
    <Fact>
    Public Sub DefaultTemplateUncheckedLeavesNoDefaultTemplate()
        Program.Main()
        Dim oMgr As CyraLia.CChartTemplateMgr = CType(VelnoMex.modUtilityMain.goChartTemplateManager, CyraLia.CChartTemplateMgr)
        ' The starting default is kept, so Finally can restore it whatever the check box changed.
        Dim sBefore As String = oMgr.DefaultTemplate
        Dim sUnchecked As String = Nothing, sChecked As String = Nothing, sTemplate As String = Nothing
        Try
            ChartOptions(
                Sub(oForm As Form)
                    Dim oCheck As CheckBox = CType(Ctl(oForm, "chkDefaultTemplate"), CheckBox)
                    ' The box is checked first, so sTemplate is the name a checked box gives,
                    ' whatever the starting state was.
                    oCheck.Checked = True
                    sTemplate = oMgr.DefaultTemplate
                    oCheck.Checked = False
                    sUnchecked = oMgr.DefaultTemplate
                    oCheck.Checked = True
                    sChecked = oMgr.DefaultTemplate
                End Sub)
        Finally
            oMgr.DefaultTemplate = sBefore
        End Try
        ' A non-empty sTemplate is required, or the equality with sChecked would prove nothing.
        Assert.False(String.IsNullOrEmpty(sTemplate))
        Assert.Equal("", sUnchecked)
        Assert.Equal(sTemplate, sChecked)
    End Sub

    <Fact>
    Public Sub TheIndicatorsTabsButtonsStandBesideTheGrid()
        Dim tGrid As Drawing.Rectangle, atButtons() As Drawing.Rectangle = Nothing, tPage As Drawing.Rectangle
        ChartOptions(
            Sub(oForm As Form)
                Dim oPage As Control = Ctl(oForm, "tabIndicators")
                ' The tab is selected and messages are pumped, so its controls are laid out before
                ' their bounds are read.
                CType(Ctl(oForm, "tabsMain"), TabControl).SelectedTab = CType(oPage, TabPage)
                Application.DoEvents()
                tPage = oPage.ClientRectangle
                tGrid = Ctl(oForm, "tdbIndicators").Bounds
                atButtons = {"cmdEditIndicator", "cmdDuplicateIndicator", "cmdAllIndicatorsOff"}.Select(Function(s) Ctl(oForm, s).Bounds).ToArray()
            End Sub)
        Assert.NotNull(atButtons)
        For Each tButton As Drawing.Rectangle In atButtons
            ' Each button must lie within the page's client area and must not overlap the grid.
            Assert.True(tPage.Contains(tButton), tButton.ToString() & " in " & tPage.ToString())
            Assert.False(tButton.IntersectsWith(tGrid), tButton.ToString() & " under " & tGrid.ToString())
        Next
    End Sub

    ''' <summary>An indicator switched on in the Indicators grid (as Test > Charting switches it) joins the template.</summary>
    <Fact>
    Public Sub AnIndicatorSwitchedOnInTheGridJoinsTheTemplate()
        Dim bJoined As Boolean
        ChartOptions(
            Sub(oForm As Form)
                Dim oGrid As Object = Ctl(oForm, "tdbIndicators")
                Dim oTable As DataTable = CType(oGrid.DataSource, DataTable)
                ' First throws if the grid has no Bollinger Bands row.
                Dim nRow As Integer = Enumerable.Range(0, oTable.Rows.Count).First(Function(i) CStr(oTable.Rows(i)("Indicator")) = "Bollinger Bands")
                Dim sProgID As String = CStr(oTable.Rows(nRow)("ProgID"))
                ' The old Enabled value is kept, so the row can be set back after the check.
                Dim bWasOn As Boolean = CBool(oTable.Rows(nRow)("Enabled"))
                ' Bookmark moves the grid to the row. Setting EditActive to True and then False
                ' wraps the value change in an edit that the grid ends.
                oGrid.Bookmark = nRow
                oGrid.EditActive = True
                oGrid.Columns.Item("Enabled").Value = True
                oGrid.EditActive = False
                ' The template is read from the form's own moTemplate, where a switch made in the
                ' grid is expected to land.
                Dim oTemplate As CyraLia.CChartTemplate = CType(ChartMouseTests.Member(oForm, "moTemplate"), CyraLia.CChartTemplate)
                Dim oPlots As New CyraLia.CPlotTemplateCollectionCore
                oTemplate.GetPlots(oPlots)
                ' The result is taken before the row is set back, so the restore does not change
                ' it.
                bJoined = Enumerable.Range(0, oPlots.Count).Any(Function(i) oPlots.Item(i).ProgID = sProgID)
                oGrid.EditActive = True
                oGrid.Columns.Item("Enabled").Value = bWasOn
                oGrid.EditActive = False
            End Sub)
        Assert.True(bJoined)
    End Sub

End Class
