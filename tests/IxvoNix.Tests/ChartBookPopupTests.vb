Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The chart book's menu, shown by the right button on the main window's own surface (below the
''' focus list's rows): its pages are folders of ChartBooks\ holding their charts' lists.
''' </summary>
Public Class ChartBookPopupTests

    ''' <summary>The command chosen while its question shows: the text typed in (if any) and OK or Yes pressed.</summary>
    Private Shared Sub Choose(ByVal oItem As ToolStripItem, ByVal sAnswer As String)
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.Modal)
                                    If oForm Is Nothing Then Exit Sub
                                    oTimer.Stop()
                                    Dim oText As TextBox = Program.Controls(oForm).OfType(Of TextBox)().FirstOrDefault()
                                    If sAnswer IsNot Nothing Then oText.Text = sAnswer
                                    Program.Controls(oForm).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "OK" OrElse b.Text.Replace("&", "") = "Yes").PerformClick()
                                End Sub
        oTimer.Start()
        oItem.PerformClick()
        WaitFor(Function() Not oTimer.Enabled, 3)
        oTimer.Dispose()
    End Sub

    Private Shared Function Pages() As String()
        Return Directory.GetDirectories(Path.Combine(msDir, "ChartBooks")).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ThePopupAddsCopiesRenamesAndDeletesAPage()
        Dim oMain As IxvoNix.mdiMain = Program.Main()
        Dim sErrors As String = LoggedErrors()
        Dim asBefore() As String = Pages()
        ' The right button on the main window's surface shows the menu; without a page yet, what
        ' acts on one is disabled.
        Converted().FormMouseUp(0, enuMouseButtons.enuRightButton, 0, 10, 10)
        Assert.True(WaitFor(Function() oMain.mnuPopupChartBook.Visible), LoggedErrors())
        Assert.False(oMain.mnuPopupChartBookCopyLayout.Enabled)
        Assert.False(oMain.mnuPopupChartBookDelete.Enabled)
        oMain.mnuPopupChartBook.Close()

        Try
            Choose(oMain.mnuPopupChartBookNewPage, "Week")
            Assert.Equal("Week", goProfile.ChartBookPage)
            ' Add Layout puts the active chart on the page (its symbol, daily).
            oMain.mnuPopupChartBookAdd.PerformClick()
            Dim asCharts() As String = File.ReadAllLines(Path.Combine(msDir, "ChartBooks", "Week", "Charts.txt"))
            Assert.Equal(1, asCharts.Length)
            Assert.EndsWith(",2,1,0", asCharts(0))
            Converted().FormMouseUp(0, enuMouseButtons.enuRightButton, 0, 10, 10)
            Assert.True(oMain.mnuPopupChartBookCopyLayout.Enabled)
            oMain.mnuPopupChartBook.Close()

            ' Copy to New Layout: a new page (its name offered) with the page's charts.
            Choose(oMain.mnuPopupChartBookCopyLayout, Nothing)
            Assert.Equal("Week Copy", goProfile.ChartBookPage)
            Assert.Equal(asCharts, File.ReadAllLines(Path.Combine(msDir, "ChartBooks", "Week Copy", "Charts.txt")))
            Choose(oMain.mnuPopupChartBookRename, "Month")
            Assert.Equal("Month", goProfile.ChartBookPage)
            Assert.Equal(asBefore.Concat({"Month", "Week"}).OrderBy(Function(s) s), Pages())
            ' Delete: the page goes and another page is current.
            Choose(oMain.mnuPopupChartBookDelete, Nothing)
            Assert.Equal(asBefore.Concat({"Week"}).OrderBy(Function(s) s), Pages())
            Assert.Equal(Pages()(0), goProfile.ChartBookPage)
            Assert.Equal(sErrors, LoggedErrors())
        Finally
            For Each sPage As String In {"Week", "Week Copy", "Month"}
                If Directory.Exists(Path.Combine(msDir, "ChartBooks", sPage)) Then Directory.Delete(Path.Combine(msDir, "ChartBooks", sPage), True)
            Next
        End Try
    End Sub

End Class
