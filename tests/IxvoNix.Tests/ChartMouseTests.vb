' Drives chart windows the way their forms do: mouse and key events go to the launcher with the
' window's WindowID, and the results are read back through private members found by reflection.
' OpenChart, CloseChart, Member, Chart, Form and Items are shared with the other chart test
' classes. OpenChart starts the program, finds the symbol among all known symbols and waits for
' bars, so tests call it before any Member lookup. MenuRequests takes the launcher's place as the
' chart's menu handler and records each menu the chart asks for.
Imports System.Reflection
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>The mouse on a chart window, as the window's events hand it to the launcher.</summary>
Public Class ChartMouseTests

    ''' <summary>A chart window of the example profile's symbol, opened as the start opens one.</summary>
    Friend Shared Function OpenChart(ByVal sSymbol As String) As Object
        Program.Main()
        Dim atSymbols() As tSymbol = Nothing
        VelnoMex.modUtilityMain.goWorld.GetAllSymbols(atSymbols)
        ' First throws if the symbol is not in the world's list, so an unknown symbol fails here
        ' rather than with an empty chart.
        Dim tSymbol As tSymbol = atSymbols.First(Function(t) t.sSymbol = sSymbol)
        Dim oWindow As Object = GetType(VTVelmeVikDLL110.CVTMain).GetMethod("OpenChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {tSymbol, enuPeriodicity.enuPeriodDaily, 1S})
        ' The wait's result is ignored; a chart that stays empty shows up in the caller's own
        ' asserts.
        WaitFor(Function() Chart(oWindow).NumRec > 0)
        Return oWindow
    End Function

    Friend Shared Sub CloseChart(ByVal oWindow As Object)
        GetType(VTVelmeVikDLL110.CVTMain).GetMethod("CloseChart", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Converted(), New Object() {oWindow})
    End Sub

    ''' <summary>
    ''' Fields are tried before properties, each with public and non-public instance flags. A name
    ''' that is neither makes GetProperty return Nothing, and GetValue then throws.
    ''' </summary>
    Friend Shared Function Member(ByVal oObject As Object, ByVal sName As String) As Object
        Dim oType As Type = oObject.GetType()
        Dim oField As FieldInfo = oType.GetField(sName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        If Not oField Is Nothing Then Return oField.GetValue(oObject)
        Return oType.GetProperty(sName, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(oObject)
    End Function

    ''' <summary>
    ''' Cast to the concrete chart class, so tests can reach members beyond the interface.
    ''' </summary>
    Friend Shared Function Chart(ByVal oWindow As Object) As CyraLia.CChart
        Return CType(Member(oWindow, "Chart"), CyraLia.CChart)
    End Function

    Friend Shared Function Form(ByVal oWindow As Object) As Form
        Return CType(Member(oWindow, "Window"), Form)
    End Function

    ''' <summary>A click on a chart gives its window the focus, so the wheel and the keys go to that chart.</summary>
    <Fact>
    Public Sub AClickOnAChartGivesItsWindowTheFocus()
        Dim oWindow As Object = OpenChart("ACME")
        ' The main window takes the focus first, so the later check passes only if the click moves
        ' it back to the chart.
        Program.Main().Focus()
        WaitFor(Function() Not Form(oWindow).ContainsFocus, 2)
        Dim nID As Short = CShort(Member(oWindow, "WindowID"))
        ' Button code 1, down then up at the same point, makes one left click.
        Converted().FormMouseDown(nID, 1S, 0S, 300.0F, 150.0F)
        Converted().FormMouseUp(nID, 1S, 0S, 300.0F, 150.0F)
        Assert.True(WaitFor(Function() Form(oWindow).ContainsFocus, 3))
        CloseChart(oWindow)
    End Sub

    ''' <summary>A right click on the price shows the chart's menu; Add Indicator plots the indicator in the chart's own template.</summary>
    <Fact>
    Public Sub ARightClickShowsTheChartsMenuWhoseIndicatorIsPlotted()
        Dim oWindow As Object = OpenChart("ACME")
        Dim nID As Short = CShort(Member(oWindow, "WindowID"))
        ' Button code 2 in place of 1 makes this a right click.
        Converted().FormMouseDown(nID, 2S, 0S, 300.0F, 150.0F)
        Converted().FormMouseUp(nID, 2S, 0S, 300.0F, 150.0F)
        Dim oMenu As VelnoMex.CContextMenu = CType(Member(Converted(), "moChartMenu"), VelnoMex.CContextMenu)
        ' Both conditions are checked: the item may be Nothing until the menu is filled, and it
        ' must also be showing.
        Assert.True(WaitFor(Function() oMenu.Menu("mnuAddAlert") IsNot Nothing AndAlso oMenu.Menu("mnuAddAlert").Owner.Visible, 3))
        ' Items flattens the submenus, and menu texts keep their & mnemonic, so the match is
        ' against "&MACD".
        Dim oMACD As ToolStripItem = Items(oMenu.Menu("mnuAddIndicator").DropDownItems).First(Function(o) o.Text = "&MACD")
        oMACD.PerformClick()
        Dim oTemplate As CyraLia.CChartTemplate = Chart(oWindow).Template
        Dim oPlots As New CyraLia.CPlotTemplateCollectionCore
        oTemplate.GetPlots(oPlots)
        ' The template stores ProgIDs, so the expected one is looked up in the indicator table
        ' under the name MACD.
        Assert.True(Enumerable.Range(0, oPlots.Count).Any(Function(i) oPlots.Item(i).ProgID = CStr(VTVotingEngine110.modSDK.gcolAllIndicators("MACD"))))
        Assert.True(oTemplate.Custom)
        ' Its plots saved to the template again (as a pane border dragged saves them): the indicator stays, no error.
        Dim sBefore As String = LoggedErrors()
        Chart(oWindow).SavePlotsToTemplate()
        Assert.Equal(sBefore, LoggedErrors())
        oPlots = New CyraLia.CPlotTemplateCollectionCore
        oTemplate.GetPlots(oPlots)
        ' sPlots lists each plot's ProgID and marks those without a child. It serves only as the
        ' failure message of the next assert.
        Dim sPlots As String = String.Join(", ", CType(Member(Chart(oWindow), "mcolPlots"), IEnumerable).Cast(Of Object)().Select(Function(o) CStr(o.ProgID) & If(o.GetChild() Is Nothing, " (no child)", "")))
        Assert.True(Enumerable.Range(0, oPlots.Count).Any(Function(i) oPlots.Item(i).ProgID = CStr(VTVotingEngine110.modSDK.gcolAllIndicators("MACD"))), sPlots)
        CloseChart(oWindow)
    End Sub

    ''' <summary>A click on the chart's Template button asks for the templates' menu (the launcher shows it).</summary>
    <Fact>
    Public Sub TheTemplateButtonAsksForTheTemplatesMenu()
        Dim oWindow As Object = OpenChart("ACME")
        Dim oChart As CyraLia.CChart = Chart(oWindow)
        ' Scans x from 0 to 198 in steps of 2 and y from 0 to 39 for the first point inside the
        ' Template button's area. First throws if the button lies outside that band.
        Dim tButton As Drawing.Point = (From x In Enumerable.Range(0, 100) From y In Enumerable.Range(0, 40)
                                        Where oChart.WithinArea(CyraLia.CChart.enuChartArea.enuChartAreaTemplate, x * 2, y, False) Select New Drawing.Point(x * 2, y)).First()
        Dim oMenus As New MenuRequests
        ' The chart's menu events go to MenuRequests in place of the launcher, so the test sees
        ' which menu the click asked for.
        CType(oChart, IGalmeLia).SetMenuEvent(oMenus)
        Dim nID As Short = CShort(Member(oWindow, "WindowID"))
        Converted().FormMouseDown(nID, 1S, 0S, tButton.X, tButton.Y)
        Converted().FormMouseUp(nID, 1S, 0S, tButton.X, tButton.Y)
        ' For one left click, exactly one request is expected, and it must be the templates menu.
        Assert.Equal({IGalmeLiaMenuEvents.enuChartRightClick.enuChartRightClickTemplates}, oMenus.colRequests.ToArray())
        CloseChart(oWindow)
    End Sub

    Friend Shared Function Items(ByVal colItems As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
        ' Recurses into each item's drop-down and yields an item before its children. OfType
        ' leaves out separators and any other items that are not menu items.
        Return colItems.OfType(Of ToolStripMenuItem)().SelectMany(Function(o) {CType(o, ToolStripItem)}.Concat(Items(o.DropDownItems)))
    End Function

    Private Class MenuRequests
        Implements IGalmeLiaMenuEvents
        Friend ReadOnly colRequests As New List(Of IGalmeLiaMenuEvents.enuChartRightClick)
        Public Sub RightClick(ByVal nMenu As IGalmeLiaMenuEvents.enuChartRightClick, ByVal fX As Single, ByVal fY As Single) Implements IGalmeLiaMenuEvents.RightClick
            colRequests.Add(nMenu)
        End Sub
    End Class

    ''' <summary>The chart's date scale and price scale show their labels (dark text in their areas).</summary>
    <Fact>
    Public Sub ThePriceAndDateScalesShowLabels()
        Dim oWindow As Object = OpenChart("ACME")
        Dim oChart As CyraLia.CChart = Chart(oWindow)
        ' Render is invoked directly, so the surface bitmap holds a fresh frame before its pixels
        ' are counted.
        oWindow.GetType().GetMethod("Render", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(oWindow, Nothing)
        Dim oBitmap As Drawing.Bitmap = CType(Member(Member(oWindow, "moSurface"), "moBitmap"), Drawing.Bitmap)
        For Each nArea As CyraLia.CChart.enuChartArea In {CyraLia.CChart.enuChartArea.enuChartAreaDates, CyraLia.CChart.enuChartArea.enuChartAreaPriceScale}
            ' Every pixel of the bitmap is tested. Those inside the area with brightness under 0.3
            ' are counted, and more than 20 of them is taken as drawn label text.
            Dim nDark As Integer = (From x In Enumerable.Range(0, oBitmap.Width) From y In Enumerable.Range(0, oBitmap.Height)
                                    Where oChart.WithinArea(nArea, x, y, False) AndAlso oBitmap.GetPixel(x, y).GetBrightness() < 0.3).Count()
            Assert.True(nDark > 20, nArea.ToString())
        Next
        CloseChart(oWindow)
    End Sub

    ''' <summary>Window > Tile Horizontal lays the charts out under the main window's menus and toolbars, drawn at their new size.</summary>
    <Fact>
    Public Sub TilingKeepsTheMenusFreeAndRedrawsTheCharts()
        Dim oWindow As Object = OpenChart("ACME")
        Item("mnuWindowTileHorizontal").PerformClick()
        ' Waiting on a condition that never holds gives the windows one second to lay out and
        ' repaint.
        WaitFor(Function() False, 1)
        Dim oContent As ToolStripContainer = CType(Ctl(Program.Main(), "ToolStripContainer"), ToolStripContainer)
        ' The content panel's client area is converted to screen coordinates; it is the space
        ' below the menus and toolbars that the chart's Top is compared with.
        Dim tArea As Drawing.Rectangle = oContent.ContentPanel.RectangleToScreen(oContent.ContentPanel.ClientRectangle)
        Dim oForm As Form = Form(oWindow)
        Assert.True(oForm.Top >= tArea.Top, oForm.Bounds.ToString() & " over " & tArea.ToString())
        Dim oBitmap As Drawing.Bitmap = CType(Member(Member(oWindow, "moSurface"), "moBitmap"), Drawing.Bitmap)
        ' Equal sizes show that the surface bitmap was rebuilt for the form's new client size
        ' after tiling.
        Assert.Equal(oForm.ClientSize, oBitmap.Size)
        CloseChart(oWindow)
    End Sub

End Class
