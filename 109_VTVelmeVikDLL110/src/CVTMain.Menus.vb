' Turns the main window's menu commands and the popups of its focus list, chart book, alerts,
' positions, playback and columns into calls on the shared globals (goWorld, goProfile,
' goProfileIni, goBrokerManager, goAlertManager, the data server) or on the chart windows held in
' mcolWindows. Most popup commands pick their target the same way: SelectedSymbol takes the focus
' list's selection, else the active chart's symbol, and SelectedGroup takes the world's selected
' group, else that symbol's group. Commands that change the profile's symbols, groups, columns or
' widths end by calling RefreshFocusList, and the focus list behind it is built on first use.
' StartTest only arms the testing timer with a test's name; RunTestStep is the method that runs a
' named test, counts its checks and reports them. Playback keeps its current bar in
' mdPlaybackDate, which StepPlayback moves on one bar per tick and Stop resets to Date.MinValue.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports VTProcess110

''' <summary>
''' The menus of the main window and of its chart windows' popups (IVTMDIMain): each opens the
''' window of the part that owns it or does its action on the profile, the charts, the focus list
''' or the brokerage.
''' </summary>
Partial Public Class CVTMain

    ''' <summary>
    ''' True from Play until Stop; Pause turns only the animation timer off and leaves this flag
    ''' set.
    ''' </summary>
    Private mbPlayback As Boolean
    ''' <summary>The bar the playback has come to (MinValue before it starts).</summary>
    Private mdPlaybackDate As Date = Date.MinValue
    ''' <summary>
    ''' The dynamic target mode DrawDynamicTarget chose last; the same value is also written to the
    ''' profile's [DynamicTarget] Mode.
    ''' </summary>
    Private mnTargetMode As enuTargetMode
    ''' <summary>
    ''' Name of the self-test StartTest armed; RunTestStep empties it again before it builds its
    ''' report, whatever the result.
    ''' </summary>
    Private msRunningTest As String = String.Empty
    ''' <summary>The focus list's column whose header was clicked last (its popup's Remove and Width act on it).</summary>
    Friend mcolFocusListColumnClicked As String = String.Empty
    ''' <summary>
    ''' Read only through the FocusList property, which creates it on first use.
    ''' </summary>
    Private moFocusList As CFocusList

#Region "Helpers of the menus"
    ''' <summary>
    ''' The UI object as a Form, or Nothing when moUI is not a Form; dialogs and floating charts
    ''' take it as their owner window.
    ''' </summary>
    Private Function MainForm() As Form
        Return TryCast(moUI, Form)
    End Function

    ''' <summary>
    ''' Shows the form modally, owned by the main window, and returns how it was closed; callers
    ''' compare the result with DialogResult.OK before acting on the form's values.
    ''' </summary>
    Private Function ShowDialogForm(ByVal oForm As Form) As DialogResult
        Return oForm.ShowDialog(MainForm())
    End Function

    ''' <summary>The focus list in the main window's panel (made on first use).</summary>
    Friend ReadOnly Property FocusList() As CFocusList
        Get
            ' Created the first time any menu needs the list, with this CVTMain as its owner, and
            ' reused by every later call.
            If moFocusList Is Nothing Then moFocusList = New CFocusList(Me)
            Return moFocusList
        End Get
    End Property

    ''' <summary>
    ''' The one refresh point that symbol, group, column, width and leading-indicator commands call
    ''' after changing the profile.
    ''' </summary>
    Friend Sub RefreshFocusList()
        FocusList.Refresh()
    End Sub

    ''' <summary>The symbol selected in the focus list, else the active chart's.</summary>
    Private Function SelectedSymbol() As tSymbol
        ' An empty symbol text means nothing is selected in the list, and only then does the
        ' active chart supply the symbol; with no active chart either, the empty symbol is
        ' returned and callers test Len(sSymbol) themselves.
        Dim tSymbol As tSymbol = FocusList.SelectedSymbol
        If Len(tSymbol.sSymbol) = 0 AndAlso Not moActive Is Nothing Then tSymbol = moActive.Symbol
        Return tSymbol
    End Function

    ''' <summary>
    ''' The world's selected group wins; otherwise the selected symbol's group is used. With symbol
    ''' X of group G selected and no group row chosen the result is G, and with nothing selected at
    ''' all it is empty.
    ''' </summary>
    Private Function SelectedGroup() As String
        Dim sGroup As String = CType(goWorld, CWorld).SelectedGroup
        Return If(Len(sGroup) > 0, sGroup, SelectedSymbol().sGroup)
    End Function

    ''' <summary>
    ''' Returns whether the focus list found and selected the symbol; Find Symbol shows its message
    ''' from this result.
    ''' </summary>
    Private Function SelectInFocusList(ByVal sSymbol As String) As Boolean
        Return FocusList.SelectSymbol(sSymbol)
    End Function

    ''' <summary>
    ''' Every symbol of the profile, filled by the world into an output array; the group commands
    ''' filter it by group name without regard to case.
    ''' </summary>
    Private Shared Function AllSymbols() As tSymbol()
        Dim atSymbols() As tSymbol = Nothing
        goWorld.GetAllSymbols(atSymbols)
        Return atSymbols
    End Function

    ''' <summary>The symbol moves to the group (joins the profile in it when it isn't there).</summary>
    Private Sub MoveToGroup(ByVal tSymbol As tSymbol, ByVal sGroup As String, Optional ByVal bCopy As Boolean = False)
        Dim bGroupAdded, bExists As Boolean
        Dim sSource As String = String.Empty, sPath As String = String.Empty
        ' The data source and path are read first, while the symbol is still in the profile, so
        ' that the entry added to the new group keeps the same source and path.
        CType(goWorld, CWorld).GetDataSource(tSymbol.sSymbol, sSource, sPath)
        ' Without bCopy the old entry is taken out of its own group, which makes this a move; with
        ' bCopy, as AddGroup calls it, the symbol stays where it was and also joins sGroup.
        If Not bCopy Then goWorld.RemoveSymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, tSymbol.sGroup, False)
        goWorld.AddSymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, tSymbol.sName, tSymbol.sSymbol, sGroup, 0, sSource, sPath, bGroupAdded, bExists, False)
    End Sub

    ''' <summary>The last close the data server holds for the symbol.</summary>
    Private Function LastPrice(ByVal tSymbol As tSymbol) As Single
        ' A reference is taken from the data server and released at the end; the early return for
        ' Nothing has nothing to release.
        Dim oData As CRTData = modMain.goDataServer.GetReference(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, Nothing)
        If oData Is Nothing Then Return 0
        ' The daily series at compression 1 is read whatever timeframe the charts show, so the
        ' price is the last daily close.
        Dim oDP As IOTDP = oData.DPObject(enuPeriodicity.enuPeriodDaily, 1)
        ' The result is 0 both when the series is missing and when it has no bars; otherwise it is
        ' the close at index NumRec - 1, for example bar 249 of a 250-bar series.
        LastPrice = If(oDP Is Nothing OrElse oDP.NumRec = 0, 0, oDP.Close(oDP.NumRec - 1))
        modMain.goDataServer.FreeReference(oData, Nothing)
    End Function

    ''' <summary>A chart in a window of its own (089's floating chart window).</summary>
    Private Sub PlotFloating(ByVal sSymbol As String)
        Dim tSymbol As tSymbol
        ' A symbol text that ResolveSymbol can't turn into a full symbol opens no window at all.
        If Not ResolveSymbol(sSymbol, tSymbol) Then Exit Sub
        Dim oForm As New CyraLia.frmChartFloating
        oForm.Text = tSymbol.sSymbol
        oForm.Show(MainForm())
        ' The next window ID is taken and then advanced, so each floating chart gets its own key
        ' in mcolWindows.
        Dim oWindow As New CChartWindow(mnNextWindowID, New CFloatingWindow(oForm))
        mnNextWindowID += 1S
        ' Registered before anything is drawn, so the new window belongs to the set that tiling,
        ' printing, drawing tools, pattern display and playback walk through.
        mcolWindows(oWindow.WindowID) = oWindow
        ' The chart is attached to the form's window handle, narrowed to a 32-bit integer.
        oWindow.Attach(oForm.Handle.ToInt32)
        AddHandler oForm.Resize, Sub() oWindow.Resize()
        ' MouseButtons values are divided by &H100000, which turns Left, Right and Middle into 1,
        ' 2 and 4, the button codes the chart window's mouse methods take; the shift argument is
        ' passed as 0.
        AddHandler oForm.MouseDown, Sub(s, e) oWindow.MouseDown(CShort(e.Button \ &H100000), 0, e.X, e.Y)
        AddHandler oForm.MouseMove, Sub(s, e) oWindow.MouseMove(CShort(e.Button \ &H100000), 0, e.X, e.Y)
        AddHandler oForm.MouseUp, Sub(s, e) oWindow.MouseUp(CShort(e.Button \ &H100000), 0, e.X, e.Y)
        ' Remove returns True only when the ID was still registered, so a window already taken out
        ' of mcolWindows is not closed a second time when its form closes.
        AddHandler oForm.FormClosed, Sub() If mcolWindows.Remove(oWindow.WindowID) Then oWindow.Close()
        ' The chart is drawn at the main timeframe from goGlobals, not at the timeframe of the
        ' active chart.
        ShowSymbol(oWindow, tSymbol, goGlobals.MainPeriodicity, goGlobals.MainCompression)
    End Sub

    Private Function SelectedPosition() As IPosition
        ' The position is looked up for the symbol SelectedSymbol picks, in the default account of
        ' the default broker.
        Return OpenPosition(SelectedSymbol().sSymbol)
    End Function

    ''' <summary>The default broker's open position in the symbol, in its default account (Nothing when it holds none).</summary>
    Friend Shared Function OpenPosition(ByVal sSymbol As String) As IPosition
        ' Returns Nothing when there is no broker manager, default broker or default account, so
        ' the loop below has an account name to compare.
        If goBrokerManager Is Nothing OrElse goBrokerManager.DefaultBroker Is Nothing OrElse goBrokerManager.DefaultBroker.DefaultAccount Is Nothing Then Return Nothing
        Dim sAccount As String = goBrokerManager.DefaultBroker.DefaultAccount.AccountName
        For Each oPosition As IPosition In goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositions
            ' Symbols compare without regard to case and account names exactly; the first matching
            ' sub-position is returned, so a symbol held twice in the account yields the earlier
            ' entry.
            If String.Compare(oPosition.Symbol, sSymbol, True) = 0 AndAlso oPosition.AccountName = sAccount Then Return oPosition
        Next
        Return Nothing
    End Function

    Private Function SelectedAlert() As IAlert
        Dim tSymbol As tSymbol = SelectedSymbol()
        ' The manager is checked before Alerts is called, because Alerts casts goAlertManager and
        ' reads its collection.
        If goAlertManager Is Nothing Then Return Nothing
        For Each oAlert As IAlert In Alerts()
            ' An alert matches when its Symbol equals the selected symbol or that symbol's group
            ' name, without regard to case; the first match in the manager's order is returned.
            If String.Compare(oAlert.Symbol, tSymbol.sSymbol, True) = 0 OrElse String.Compare(oAlert.Symbol, tSymbol.sGroup, True) = 0 Then Return oAlert
        Next
        Return Nothing
    End Function

    ''' <summary>The alerts' popup, shown when the focus list's symbol (or its group) has an alert.</summary>
    Friend Function PopupAlerts() As Boolean
        ' Returns False and shows nothing when there is no alert manager or neither the current
        ' symbol nor its group has an alert.
        If goAlertManager Is Nothing OrElse SelectedAlert() Is Nothing Then Return False
        ' Only fired alerts count: two fired alerts, one acknowledged and one not, set both flags
        ' below, while alerts that have not fired set neither.
        Dim colFired As List(Of VTBrokerageEngine110.CVTAlert) = Alerts().Cast(Of VTBrokerageEngine110.CVTAlert)().Where(Function(a) a.Fired).ToList()
        Dim bAcknowledged As Boolean = colFired.Any(Function(a) a.Acknowledged), bUnacknowledged As Boolean = colFired.Any(Function(a) Not a.Acknowledged)
        ' The watch-list flag follows whether the manager holds any watch-list item at all,
        ' whatever the selection.
        Dim bWatchList As Boolean = AlertMgr().WatchList.Count > 0
        ' Each flag fills two adjacent arguments of PopupAlertsMenu, after three fixed True
        ' values.
        CType(moUI, IVTMDIMainUIPopup).PopupAlertsMenu(True, True, True, bAcknowledged, bAcknowledged, bUnacknowledged, bUnacknowledged, bWatchList, bWatchList)
        Return True
    End Function

    Private Function Alerts() As List(Of IAlert)
        Dim colAlerts As New List(Of IAlert)
        ' The manager's INSCollection is copied into a fresh List by index, 0 to Count - 1, so
        ' callers can use LINQ on it and remove alerts from the manager while holding the copy.
        Dim colAll As INSCollection = CType(goAlertManager, VTBrokerageEngine110.CVTAlertManager).Alerts
        For nIndex As Integer = 0 To colAll.Count - 1
            colAlerts.Add(CType(colAll(nIndex), IAlert))
        Next
        Return colAlerts
    End Function

    Private Sub DeleteAlerts(ByVal oWhich As Func(Of IAlert, Boolean))
        ' The matches are collected with ToList before the first removal, so RemoveAlert never
        ' runs while the filter is still being enumerated.
        For Each oAlert As IAlert In Alerts().Where(oWhich).ToList()
                AlertMgr().RemoveAlert(oAlert.AlertID)
        Next
    End Sub

    Private Shared Function AlertMgr() As VTBrokerageEngine110.CVTAlertManager
        ' The concrete manager type, cast on each call; EditAlert, RemoveAlert and the watch list
        ' used by these menus belong to it.
        Return CType(goAlertManager, VTBrokerageEngine110.CVTAlertManager)
    End Function

    ''' <summary>The chart book's page in use (the profile's, else the first page), its folder made when it has none yet.</summary>
    Private Function CurrentPage() As String
        Dim sPage As String = goProfile.ChartBookPage
        ' An empty page name is replaced by the translated "Page 1" and written back to the
        ' profile, so later calls find the same page.
        If Len(sPage) = 0 Then
            sPage = TL("Page 1")
            goProfile.ChartBookPage = sPage
        End If
        ' CreatePage runs on every call, so a page named in the profile whose folder has gone is
        ' made again before the caller uses it.
        CType(moLaunch.moSignalWatch, IOTSignalWatch).CreatePage(sPage)
        Return sPage
    End Function

    ''' <summary>A column of the focus list is shown, or hidden (the profile's Columns settings).</summary>
    Private Sub ToggleColumn(ByVal sColumn As String)
        ' An empty key, such as Remove before any column header was clicked, changes nothing.
        If Len(sColumn) = 0 Then Exit Sub
        ' Choosing an OmniVest column signs in to OmniVest again (when not signed in).
        If sColumn.StartsWith("OV") Then mbOmniVestTried = False
        ' The stored flag is flipped; a key not yet in the profile starts from
        ' CFocusList.IsDefaultColumn, so a default column clicked the first time is saved as False
        ' and hides, and any other column is saved as True and shows.
        goProfileIni.SaveData("Columns", sColumn, Not goProfileIni.LoadData("Columns", sColumn, CFocusList.IsDefaultColumn(sColumn)))
        RefreshFocusList()
    End Sub

    Private Sub SetLeadingIndicator(ByVal sGroup As String, ByVal bEnable As Boolean)
        ' An empty group name is ignored, which lets Enable All and Silence All pass every
        ' distinct group name, the empty one included.
        If Len(sGroup) = 0 Then Exit Sub
        ' Kept per group under [LeadingIndicator], with the group name as the key.
        goProfileIni.SaveData("LeadingIndicator", sGroup, bEnable)
        ' The popup's check mark takes the value just saved, whichever group it was for.
        CType(moUI, IVTMDIMainUIPopup).mnuPopupLeadingIndicatorEnableChecked = bEnable
        RefreshFocusList()
    End Sub

    ''' <summary>The geometry scan servers (the measures of the symbols' shapes and clocks) are enabled, or disabled.</summary>
    Private Sub SetGeometryServer(ByVal bEnable As Boolean)
        ' The choice is saved to the INI, mirrored in goGlobals and shown in the menus before the
        ' server is connected or disconnected, so the menus already match while the connection
        ' call runs.
        goGlobals.goIni.SaveData(CVTLaunch.INI_SECT_OPTIONS, "GeometryServer", bEnable)
        goGlobals.GeometryServer = bEnable
        UpdateMenuStatus()
        If bEnable Then ConnectGeometryServer() Else DisconnectGeometryServer()
        RefreshFocusList()
    End Sub

    Private Sub OpenDocument(ByVal sPath As String)
        ' A missing file only brings a message naming the bare file; nothing is started.
        If Not File.Exists(sPath) Then
            MsgBox(TL("%1 is not installed.", Path.GetFileName(sPath)), MsgBoxStyle.Information)
            Exit Sub
        End If
        ' Process.Start opens the file with the program the system associates with its extension.
        Process.Start(sPath)
    End Sub

    ''' <summary>A page of the maker's web site, as Database\VTWeb.INI names it ([URLs]).</summary>
    Private Sub OpenWebPage(ByVal sPage As String)
        ' The address is looked up in the [URLs] section by the page key, such as "Club", "Home",
        ' "Support" or "Forum" from the Help items.
        Dim sUrl As String = CIni.LoadStringFromIni(AppPath & "Database\VTWeb.INI", "URLs", sPage, "")
        ' An empty or missing entry shows a message instead of starting a browser.
        If Len(sUrl) = 0 Then
            MsgBox(TL("No address is set for %1 ([URLs] %1 in Database\VTWeb.INI).", sPage), MsgBoxStyle.Information)
            Exit Sub
        End If
        Process.Start(sUrl)
    End Sub

    ''' <summary>
    ''' The symbols of the file the main window chose join the focus list: a map or profile's through
    ''' the callback, a text, Excel or database file's from the table and column chosen (as
    ''' CSymbolImport imports the file its own dialog chooses).
    ''' </summary>
    Private Sub ImportSymbolFile(ByVal sFile As String)
        Dim oImport As New CyraLia.CSymbolImport
        Dim oCallback As IOTProcessCallback = CType(moLaunch, IOTProcessCallback)
        ' A file with the program's own profile extension that the callback accepts as a profile
        ' goes through the callback's importer straight into the focus list.
        If oImport.IsDalrizaFileExt(sFile) AndAlso oCallback.ValidProfileToImport(sFile, False) Then
            oCallback.ImportSymbols(sFile, enuScanList.enuScanListFocusList, "")
        Else
            ' Any other file has its import type chosen by extension; a negative type means an
            ' extension the importer doesn't know.
            Dim nType As enuImportType = oImport.FileExtentionIndex(sFile), sTable As String = "", sField As String = ""
            ' This exit skips the refresh: an unknown type or a file that won't open leaves the
            ' list as it was, and CloseFile below is reached only for a file that opened.
            If nType < 0 OrElse Not oImport.OpenFile(sFile, nType) Then Exit Sub
            ' The user chooses the table and field that hold the symbols; cancelling imports
            ' nothing but still closes the file.
            If New CyraLia.frmSelectSymbolLoc().Display(oImport, nType, sTable, sField) Then
                ' Each symbol the importer finds is offered to the focus list one at a time
                ' through frmFocusListSymbolExists with True.
                For Each tSymbol As tSymbol In oImport.GetSymbols(sFile, sTable, sField, nType, New SortedList(Of String, String)).Values
                    oCallback.frmFocusListSymbolExists(tSymbol.sSymbol, True, "")
                Next
            End If
            oImport.CloseFile()
        End If
        RefreshFocusList()
    End Sub

    Private Sub ShowCharts(ByVal bShow As Boolean)
        For Each oWindow As CChartWindow In mcolWindows.Values
            ' Only windows that are WinForms forms are shown or hidden; a window of any other kind
            ' is left as it is.
            Dim oForm As Form = TryCast(oWindow.Window, Form)
            If Not oForm Is Nothing Then oForm.Visible = bShow
        Next
    End Sub

    ''' <summary>The chart windows side by side below the main window (rows or columns).</summary>
    Private Sub TileCharts(ByVal bHorizontal As Boolean)
        ' A snapshot of the windows fixes both the count and the order for the whole layout.
        Dim colWindows As List(Of CChartWindow) = mcolWindows.Values.ToList()
        If colWindows.Count = 0 Then Exit Sub
        ' The main window's area under its menu and toolbars (its content), on the screen.
        Dim oArea As Drawing.Rectangle = Screen.PrimaryScreen.WorkingArea
        ' The container is searched for by name anywhere under the main window; without it, the
        ' primary screen's working area set above is shared out instead.
        Dim oContent As ToolStripContainer = TryCast(CType(moUI, Control).Controls.Find("ToolStripContainer", True).FirstOrDefault(), ToolStripContainer)
        ' The content panel's client area, converted to screen coordinates, becomes the area
        ' divided among the windows.
        If Not oContent Is Nothing Then oArea = oContent.ContentPanel.RectangleToScreen(oContent.ContentPanel.ClientRectangle)
        Dim nCount As Integer = colWindows.Count
        For nIndex As Integer = 0 To nCount - 1
            If bHorizontal Then
                ' Rows: nIndex * Height is computed before the integer division, so three windows
                ' over a height of 1000 get tops 0, 333 and 666 and a height of 333 each.
                colWindows(nIndex).Window.MoveIt(oArea.Left, oArea.Top + nIndex * oArea.Height \ nCount, oArea.Width, oArea.Height \ nCount)
            Else
                ' Columns work the same way along the width: four windows across 1200 pixels start
                ' at 0, 300, 600 and 900, each 300 wide.
                colWindows(nIndex).Window.MoveIt(oArea.Left + nIndex * oArea.Width \ nCount, oArea.Top, oArea.Width \ nCount, oArea.Height)
            End If
            ' Drawn at once at the new size.
            colWindows(nIndex).Resize()
        Next
    End Sub

    ''' <summary>The drawing tool's mode on the charts' surfaces.</summary>
    Private Shared Function GraphModeOf(ByVal nCmd As enuDrawCommand) As enuPCDGraphMode
        ' Each drawing command selects the chart surface mode of the same kind; the plain alert
        ' and trendline alert commands share one alert mode.
        Select Case nCmd
            Case enuDrawCommand.enuDrawSupport : Return enuPCDGraphMode.enuGraphModeSupport
            Case enuDrawCommand.enuDrawRay : Return enuPCDGraphMode.enuGraphModeRay
            Case enuDrawCommand.enuDrawLine : Return enuPCDGraphMode.enuGraphModeLine
            Case enuDrawCommand.enuDrawSegment : Return enuPCDGraphMode.enuGraphModeSegment
            Case enuDrawCommand.enuDrawAlert, enuDrawCommand.enuDrawTrendlineAlert : Return enuPCDGraphMode.enuGraphModeAlert
            Case enuDrawCommand.enuDrawEights : Return enuPCDGraphMode.enuGraphModeEights
            Case enuDrawCommand.enuDrawFibonacciRetracement : Return enuPCDGraphMode.enuGraphModeFibonacciRetracement
            Case enuDrawCommand.enuDrawRewardRisk : Return enuPCDGraphMode.enuGraphModeRewardRisk
            Case enuDrawCommand.enuDrawText : Return enuPCDGraphMode.enuGraphModeText
            Case enuDrawCommand.enuDrawLongSignal : Return enuPCDGraphMode.enuGraphModeLongSignal
            Case enuDrawCommand.enuDrawShortSignal : Return enuPCDGraphMode.enuGraphModeShortSignal
            Case enuDrawCommand.enuDrawReinforcingLongSignal : Return enuPCDGraphMode.enuGraphModeReinforcingLongSignal
            Case enuDrawCommand.enuDrawReinforcingShortSignal : Return enuPCDGraphMode.enuGraphModeReinforcingShortSignal
            Case enuDrawCommand.enuDrawDelete : Return enuPCDGraphMode.enuGraphModeDelete
            Case enuDrawCommand.enuDrawFulcrum : Return enuPCDGraphMode.enuGraphModeFulcrum
            Case enuDrawCommand.enuRegressionChannel : Return enuPCDGraphMode.enuGraphModeRegressionChannel
            Case enuDrawCommand.enuPitchfork : Return enuPCDGraphMode.enuGraphModePitchfork
            Case enuDrawCommand.enuFibonacciArc : Return enuPCDGraphMode.enuGraphModeFibonacciArc
            Case enuDrawCommand.enuGannFan : Return enuPCDGraphMode.enuGraphModeGannFan
            Case enuDrawCommand.enuTironeLevels : Return enuPCDGraphMode.enuGraphModeTironeLevels
            Case enuDrawCommand.enuDrawCycleLines : Return enuPCDGraphMode.enuGraphModeCycleLines
            Case enuDrawCommand.enuDrawFibonacciExt : Return enuPCDGraphMode.enuGraphModeFibonacciExt
            Case enuDrawCommand.enuDrawArc : Return enuPCDGraphMode.enuGraphModeArc
            Case enuDrawCommand.enuDrawEllipse : Return enuPCDGraphMode.enuGraphModeEllipse
            Case enuDrawCommand.enuDrawRectangle : Return enuPCDGraphMode.enuGraphModeRectangle
            Case enuDrawCommand.enuDrawParallelLines : Return enuPCDGraphMode.enuGraphModeParallelLines
            Case enuDrawCommand.enuDrawVLine : Return enuPCDGraphMode.enuGraphModeVLine
            Case enuDrawCommand.enuDrawArrow : Return enuPCDGraphMode.enuGraphModeArrow
            Case enuDrawCommand.enuDrawTarget : Return enuPCDGraphMode.enuGraphModeTarget
            Case enuDrawCommand.enuDrawInRange : Return enuPCDGraphMode.enuGraphModeInRange
            Case enuDrawCommand.enuDrawOutRange : Return enuPCDGraphMode.enuGraphModeOutRange
            Case enuDrawCommand.enuDrawSineWave : Return enuPCDGraphMode.enuGraphModeSineWave
            Case enuDrawCommand.enuDrawSupResAlert : Return enuPCDGraphMode.enuGraphModeSupResAlert
            Case enuDrawCommand.enuDrawEightsAlert : Return enuPCDGraphMode.enuGraphModeEightsAlert
        End Select
        ' Any command without a case, the pointer among them, falls through to None;
        ' DrawDynamicTarget relies on this when the target is switched off.
        Return enuPCDGraphMode.enuGraphModeNone
    End Function
#End Region

#Region "The self-tests"
    ''' <summary>A self-test starts on the test timer (its steps run one a tick).</summary>
    Private Sub StartTest(ByVal sTest As String)
        ' The name is kept in msRunningTest and put in the timer's tag, and the timer is armed at
        ' 100 ms; no test code runs in this method.
        msRunningTest = sTest
        moUI.tmrTestingTag = sTest
        moUI.tmrTestingInterval = 100
        moUI.tmrTestingEnabled = True
    End Sub

    ''' <summary>
    ''' The self-test named: the libraries' own tests (the voting engine's, the charts', the
    ''' patterns'), the charts and profiles exercised; the result is logged and shown.
    ''' </summary>
    Private Sub RunTestStep(ByVal sTest As String)
        ' The counts start at 0 and each library test adds to them by reference, so a single run
        ' sums the checks of several test sets.
        Dim nTests, nFailed As Integer
        Dim sResults As String = String.Empty, sMessage As String = String.Empty, fTime As Single
        Dim oVoting As New VTVotingEngine110.CTesting, oCharts As New CyraLia.CTesting, oPatterns As New VTPatternEngine110.CTesting
        ' Errors left from earlier work are cleared, so ErrorOccurred in the charting loop
        ' reflects only this run.
        ResetError()
        Select Case sTest
            ' Several menu names share one case: Smoke and AllShort both run only the smoke test
            ' here, Full and AllFull the full one.
            Case "Smoke", "AllShort"
                nTests += 1 : If Not RunSmokeTest(sMessage, fTime) Then nFailed += 1
            Case "Full", "AllFull"
                Dim sCulprits As String = String.Empty
                nTests += 1 : If Not RunFullTest(sMessage, fTime, sCulprits) Then nFailed += 1
            Case "Charting", "Sizing", "PageUpDown"
                oCharts.TestChartOptions(False, nTests, nFailed, "Default")
                For Each oWindow As CChartWindow In mcolWindows.Values.ToList()
                    nTests += 1
                    ' Each chart window is resized to 400 by 300 at its current position, redrawn
                    ' and scrolled one wheel notch each way; any error raised meanwhile counts
                    ' that window as failed.
                    oWindow.Window.MoveIt(oWindow.Window.Left, oWindow.Window.Top, 400, 300) : oWindow.Resize()
                    oWindow.MouseWheel(0, 120, 10, 10) : oWindow.MouseWheel(0, -120, 10, 10)
                    If ErrorOccurred() Then nFailed += 1
                Next
            Case "Indicators"
                oCharts.TestEditPropertiesForAllPlots(False, nTests, nFailed)
            Case "EditList"
                oVoting.TestINI(False, nTests, nFailed)
            Case "Profiles", "FileMenus"
                oVoting.TestProfileImport(False, nTests, nFailed)
            Case "ExchangeInfo", "TBOs"
                nTests += 1
                ' A round trip: today's trade date is turned into a bar offset and back, and the
                ' check fails when the date that comes back differs.
                Dim dToday As Date = goTradePeriodMgr.MakeTradeDate(goTradePeriodMgr.DefaultCountry, goTradePeriodMgr.DefaultExchange, Today, enuPeriodicity.enuPeriodDaily, 1)
                Dim nTBO As Integer = goTradePeriodMgr.ConvertDateToTBO(goTradePeriodMgr.DefaultCountry, goTradePeriodMgr.DefaultExchange, dToday, enuPeriodicity.enuPeriodDaily, 1)
                If goTradePeriodMgr.ConvertTBOToDate(goTradePeriodMgr.DefaultCountry, goTradePeriodMgr.DefaultExchange, nTBO, enuPeriodicity.enuPeriodDaily, 1) <> dToday Then nFailed += 1
            Case "GraphicalObjects", "Links", "ChartBook"
                oCharts.TestDuplicatePlots(False, nTests, nFailed, moLaunch.moChartTemplateMgr.GetTemplate("Default", False))
            Case "Alerts", "DataFeeds", "Transforms", "UIRandom", "UISpecific"
                oCharts.TestFormTranslation(False, nTests, nFailed)
            Case "MeasurementsShort", "MeasurementsFull"
                ' The name MeasurementsShort selects the short run; MeasurementsFull passes False.
                oCharts.TestMeasurements(Nothing, moLaunch.moSignalWatch, sTest = "MeasurementsShort", False, nTests, nFailed)
            Case Else
                ' Names that begin with "Measurement:" carry the measurement after that
                ' 12-character prefix, so "Measurement:X" tests X alone; any other unknown name
                ' runs no case.
                If sTest.StartsWith("Measurement:") Then
                    oCharts.TestMeasurement(VTVotingEngine110.CVotingEngineLib.CreateMeasurementObject(sTest.Substring(12)), Nothing, moLaunch.moSignalWatch, True, False, nTests, nFailed)
                End If
        End Select
        ' The pattern properties test runs after every case, so even a name with no case reports
        ' at least those checks.
        oPatterns.TestPatternProperties(0, False, nTests, nFailed)
        msRunningTest = String.Empty
        ' The report reads like "Test Sizing: 6 tests, 1 failed.", followed on a new line by any
        ' message the smoke or full test returned.
        sMessage = TL("Test %1: %2 tests, %3 failed.", sTest, nTests, nFailed) & If(Len(sMessage) > 0, vbCrLf & sMessage, "")
        Log(sMessage)
        ' Under automated testing the report only goes to the log; otherwise a message box shows
        ' it too, with the warning icon when any check failed.
        If Not goGlobals.AutoTesting Then MsgBox(sMessage, If(nFailed = 0, MsgBoxStyle.Information, MsgBoxStyle.Exclamation))
    End Sub

    ''' <summary>
    ''' An error raised in the library named, as a solved or unsolved one, through its error
    ''' handling (the exchanges' and the loaders' libraries log through the base library's).
    ''' </summary>
    Private Sub TestErrorHandling(ByVal sLibrary As String, ByVal bSolved As Boolean)
        ' Names without a case of their own, including the empty name the plain Solved and
        ' Unsolved items pass, go to the base library.
        Select Case sLibrary
            Case "Graphs" : Call New VTGraphs110.COTGraphsLib().TestErrorHandling(bSolved)
            Case "Indicator" : moLaunch.moVotingEngineLib.TestIndicatorsErrorHandling(bSolved)
            Case "Measure" : moLaunch.moVotingEngineLib.TestSystemsErrorHandling(bSolved)
            Case "Controls" : moLaunch.moCoreLib.TestErrorHandling(bSolved)
            Case "ReportingEngine" : moLaunch.moReportingEngineLib.TestErrorHandling(bSolved)
            Case Else : moLaunch.moBaseLib.TestErrorHandling(bSolved)
        End Select
    End Sub
#End Region

#Region "IVTMDIMain: the menus"
    Public Sub mnuEditBrokerSettingsClick() Implements IVTMDIMain.mnuEditBrokerSettingsClick
        ' The menus are enabled again with the current AuthorizedPRO and AuthorizedEliteTrader
        ' rights only when the settings dialog reports a change.
        If goBrokerManager.EditSettings() Then moUI.EnableMenus(True, moLaunch.moSecurity.AuthorizedPRO, moLaunch.moSecurity.AuthorizedEliteTrader)
    End Sub

    Public Sub mnuEditTradePlansClick() Implements IVTMDIMain.mnuEditTradePlansClick
        Dim sError As String = String.Empty
        ' A False result with an empty error text shows nothing; only an error text the manager
        ' filled reaches the user.
        If Not goBrokerManager.GlobalTradePlanManager.ManageTemplates(True, sError) AndAlso Len(sError) > 0 Then MsgBox(sError, MsgBoxStyle.Exclamation)
    End Sub

    Public Sub mnuEditPatternsClick() Implements IVTMDIMain.mnuEditPatternsClick
        ' The patterns' settings of the active chart's timeframe (the pattern manager's window).
        Dim aoDP() As IOTDP = If(moActive Is Nothing OrElse moActive.Data Is Nothing, New IOTDP() {}, New IOTDP() {moActive.Data.DPObject(moActive.Periodicity, moActive.Compression)})
        Dim oIndicators As INSIndicatorLib = CType(moLaunch.moSignalWatch, IOTSignalWatch).IndicatorLib()
        Dim bChangedPatterns, bChangedDisplay As Boolean
        ' Without an active chart the pattern manager gets an empty series array rather than
        ' Nothing; the main timeframe is passed in both cases.
        moLaunch.moPatternManager.EditSettings(goGlobals.MainPeriodicity, goGlobals.MainCompression, aoDP, oIndicators, bChangedPatterns, bChangedDisplay, moLaunch.moSignalWatch)
        ' Plots are refreshed only when the pattern or display settings changed.
        If bChangedPatterns OrElse bChangedDisplay Then goWorld.UpdatePlots()
    End Sub

    Public Sub mnuEditToDoListClick() Implements IVTMDIMain.mnuEditToDoListClick
        ' The To Do list with the profile's strategies (CVTMain.ToDoList.vb).
        ShowToDoList()
    End Sub

    Public Sub mnuEditEliteTraderClick() Implements IVTMDIMain.mnuEditEliteTraderClick
        goBrokerManager.EditEliteTraderSettings()
    End Sub

    Public Sub mnuEditVotePCsClick() Implements IVTMDIMain.mnuEditVotePCsClick
        ' The profile's timeframes: the voting engine's list edited and kept in the profile (its
        ' PeriodSettings; a timeframe already there keeps its settings), the data server loads them.
        Dim anPeriodicity() As enuPeriodicity = Nothing, anCompression() As Integer = Nothing, abAnalysis() As Boolean = Nothing
        ' The profile's current timeframes are read first so the dialog opens showing them.
        CType(moLaunch.moSignalWatch, IOTSignalWatch).GetProfileTimeframes(goProfile.Name, anPeriodicity, anCompression, abAnalysis)
        Dim oForm As New CyraLia.frmTimeframes
        oForm.Initialize(anPeriodicity, anCompression, abAnalysis)
        ' Cancelling leaves the voting engine's periods untouched.
        If ShowDialogForm(oForm) = DialogResult.OK Then
            Dim colPeriods As New List(Of CPeriod)
            ' The existing CPeriod objects are copied out before ClearPeriods, since otherwise a
            ' timeframe kept in the list would lose its settings.
            For nIndex As Integer = 0 To goVote.NumPeriods - 1 : colPeriods.Add(goVote.Period(nIndex)) : Next
            oForm.GetTimeframes(anPeriodicity, anCompression, abAnalysis)
            goVote.ClearPeriods()
            For nIndex As Integer = 0 To anPeriodicity.Length - 1
                Dim nPeriodicity As enuPeriodicity = anPeriodicity(nIndex), nCompression As Short = CShort(anCompression(nIndex))
                ' A kept timeframe is found by periodicity and compression: daily 1 already
                ' present reuses its object, while a newly added weekly 2 gets a fresh CPeriod
                ' with an empty last argument.
                Dim oPeriod As CPeriod = colPeriods.FirstOrDefault(Function(p) p.Periodicity = nPeriodicity AndAlso p.Compression = nCompression)
                If oPeriod Is Nothing Then oPeriod = New CPeriod(nPeriodicity, nCompression, nPeriodicity, nCompression, "")
                ' Only the analysis flag is taken from the dialog, for old and new timeframes
                ' alike.
                oPeriod.Analyze = abAnalysis(nIndex)
                goVote.AddPeriod(oPeriod)
            Next
            ' Saved, reloaded from the profile and handed to the launcher in that order, so the
            ' timeframes loaded are the ones just stored.
            goProfile.SavePeriods()
            goProfile.LoadPeriods(True)
            moLaunch.LoadTimeframes()
        End If
        ' Disposed after either result of the dialog.
        oForm.Dispose()
    End Sub

    Public Sub mnuEditVBAClick() Implements IVTMDIMain.mnuEditVBAClick
        moLaunch.moIDE.ShowIDE(moLaunch.moSecurity.AuthorizedPRO)
    End Sub

    Public Sub mnuExchangeEditClick() Implements IVTMDIMain.mnuExchangeEditClick
        goTradePeriodMgr.DoExchangeSettings(False)
    End Sub

    Public Sub mnuFileImportDataClick() Implements IVTMDIMain.mnuFileImportDataClick
        ' Bars from a file (the CSV importer's dialogs) are saved in the program's own store and charted.
        Dim oCSV As New VTLoadSave110.CLSCSV
        ' A cancelled or failed importer setup ends here with nothing changed.
        If Not oCSV.Initialize(goTradePeriodMgr, Nothing, True) Then Exit Sub
        Dim sSymbol As String = "", sCountry As String = "", sExchange As String = "", nType As enuSymbolType, nPeriod As enuPeriodicity, nCompression As Short
        oCSV.GetSymbolInfo(sSymbol, sCountry, sExchange, nType, nPeriod, nCompression)
        Dim adDate() As Date = Nothing, afO() As Single = Nothing, afH() As Single = Nothing, afL() As Single = Nothing, afC() As Single = Nothing, afV() As Single = Nothing, afOI() As Single = Nothing
        ' The importer fills parallel arrays of date, open, high, low, close, volume and open
        ' interest for bars up to now; nNum is how many bars it returned.
        Dim nNum As Integer = CType(oCSV, INSLoadSave).LoadData(sSymbol, sCountry, sExchange, nType, "", goWorld.ProfileMode, 0, Now, nPeriod, nCompression, adDate, afO, afH, afL, afC, afV, afOI, Nothing, Nothing)
        ' No bars means nothing is stored, added or charted.
        If nNum = 0 Then Exit Sub
        ' The program's own loader, fetched by its source name, receives the imported bars.
        Dim oStore As INSLoadSave = CType(moLaunch, IOTProcessCallback).GetLoadSave("Dalriza", "")
        ' The arrays are written with nNum given as both counts and the first bar's date adDate(0)
        ' as the last argument.
        oStore.SaveData(sSymbol, sCountry, sExchange, nType, sSymbol, "", goWorld.ProfileMode, nPeriod, nCompression, False, nNum, adDate, afO, afH, afL, afC, afV, afOI, nNum, adDate(0))
        Dim bGroupAdded, bExists As Boolean
        ' The symbol joins the profile with no group, its own text as its name, and the same
        ' source name, so later loads read the bars just saved.
        goWorld.AddSymbol(sSymbol, sCountry, sExchange, nType, sSymbol, sSymbol, "", 0, "Dalriza", "", bGroupAdded, bExists, True)
        RefreshFocusList()
        ' Charted last, once the symbol exists in the profile.
        ReplaceChart(sSymbol, True, False)
    End Sub

    Public Sub mnuPopupAddSymbolClick() Implements IVTMDIMain.mnuPopupAddSymbolClick
        Dim sSymbol As String = InputBox(TL("Symbol:"), TL("Add Symbol"))
        ' Whitespace-only input cancels, but the text goes on untrimmed; country and exchange
        ' start empty for AddNewSymbol.
        If Len(Trim(sSymbol)) = 0 Then Exit Sub
        Dim sCountry As String = "", sExchange As String = ""
        ' The list is refreshed only when AddNewSymbol reports the symbol was added.
        If CType(moLaunch, IOTProcessCallback).AddNewSymbol(enuSymbolType.enuSymbolTypeStock, sSymbol, sCountry, sExchange) Then RefreshFocusList()
    End Sub

    Public Sub mnuPopupFLCopySymbolsClick() Implements IVTMDIMain.mnuPopupFLCopySymbolsClick
        ' The selected group's symbols (or the selected one) go to the clipboard, one a line.
        Dim sGroup As String = SelectedGroup()
        ' With a group, the clipboard gets every symbol of that group in the profile's order;
        ' without one, only the selected symbol, which may be empty.
        Dim atSymbols() As tSymbol = If(Len(sGroup) > 0, AllSymbols().Where(Function(t) String.Compare(t.sGroup, sGroup, True) = 0).ToArray(), New tSymbol() {SelectedSymbol()})
        ' Joined with CR LF, so three symbols become three lines.
        Clipboard.SetText(String.Join(vbCrLf, atSymbols.Select(Function(t) t.sSymbol)))
    End Sub

    Public Sub mnuPopupFLPasteSymbolsClick(ByVal pasteAction As IVTMDIMain.enuPasteSymbolsAction) Implements IVTMDIMain.mnuPopupFLPasteSymbolsClick
        ' The clipboard's symbols join this group, a new group or their own group.
        If Not Clipboard.ContainsText() Then Exit Sub
        ' sGroup stays empty for the automatic case, which doesn't use it; a blank new-group name
        ' cancels the whole paste.
        Dim sGroup As String = String.Empty
        Select Case pasteAction
            Case IVTMDIMain.enuPasteSymbolsAction.enuCurrentGroup : sGroup = SelectedGroup()
            Case IVTMDIMain.enuPasteSymbolsAction.enuNewGroup : sGroup = InputBox(TL("Group:"), TL("Paste Symbols")) : If Len(sGroup) = 0 Then Exit Sub
        End Select
        ' The text is split on CR, LF, comma, tab and space with empty pieces dropped, so "A, B"
        ' followed by a line break and "C" yields A, B and C.
        For Each sSymbol As String In Clipboard.GetText().Split({vbCr, vbLf, ",", vbTab, " "}, StringSplitOptions.RemoveEmptyEntries)
            Dim tSymbol As tSymbol
            ' A symbol ResolveSymbol doesn't know is skipped; the others still paste.
            If Not ResolveSymbol(sSymbol, tSymbol) Then Continue For
            ' With enuAutoGroup each symbol keeps the group ResolveSymbol gave it.
            If pasteAction <> IVTMDIMain.enuPasteSymbolsAction.enuAutoGroup Then tSymbol.sGroup = sGroup
            CType(goWorld, CWorld).AddToProfile(tSymbol)
        Next
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupEditTransformMultiplierClick() Implements IVTMDIMain.mnuPopupEditTransformMultiplierClick
        ' The transform's multiplier (how far the symbols move by their analysis).
        Dim sValue As String = InputBox(TL("Multiplier:"), TL("Transform Multiplier"), goProfileIni.LoadData("Transform", "Multiplier", "1"))
        ' Cancel returns an empty string, which is not numeric, so nothing is saved; a valid value
        ' is stored as typed and the world is transformed again. IsNumeric follows the thread's
        ' culture, which the locale test items change.
        If IsNumeric(sValue) Then goProfileIni.SaveData("Transform", "Multiplier", sValue) : goWorld.Transform()
    End Sub

    Public Sub mnuPopupPlaybackBookmarksClick() Implements IVTMDIMain.mnuPopupPlaybackBookmarksClick
        Dim dDate As Date, nPeriodicity As enuPeriodicity, nCompression As Short
        ' Only the chosen date is applied: it becomes the callback's chart date and the charts are
        ' moved to it.
        If New CyraLia.frmPlaybackBookmarks().ShowForm(dDate, nPeriodicity, nCompression) Then
            CType(moLaunch, IOTProcessCallback).ChartDate = dDate
            CType(moLaunch, IOTProcessCallback).UpdateChartDate()
        End If
    End Sub

    Public Sub mnuPopupPlaybackLabmodeClick() Implements IVTMDIMain.mnuPopupPlaybackLabmodeClick
        ' The lab mode: the market replayed from a date on the broker's lab account, bar by bar as
        ' the playback steps (the simulation's dates chosen first); chosen again, it ends.
        Dim oLab As ILabControl = goBrokerManager.LabControl
        Dim bCancel, bContinue As Boolean, dStart, dEnd As Date
        ' Chosen while in lab mode, the item ends the lab session, returns to real mode and stops
        ' the playback.
        If goGlobals.Mode = enuMode.LAB_MODE Then
            oLab.EndLabSession()
            goGlobals.Mode = enuMode.REAL_MODE
            mnuPopupPlaybackStopClick()
        Else
            Dim oForm As New CyraLia.frmLabModeBegin
            ' The simulation starts where the last one started (a year back the first time: an unset
            ' date is out of the pickers' range); one started in this run may be continued.
            oForm.Initialize(goGlobals.LabModeStartDate <> Date.MinValue, If(goGlobals.LabModeStartDate = Date.MinValue, "", TL("Started %1, at %2", goGlobals.LabModeStartDate.ToShortDateString(), goGlobals.LabMarketDate.ToShortDateString())),
                             If(goGlobals.LabModeStartDate = Date.MinValue, Today.AddYears(-1), goGlobals.LabModeStartDate), Today, goWorld.IsRTProfile)
            ' A cancelled dialog returns before the mode changes, so the check mark and the menus
            ' stay as they were.
            If ShowDialogForm(oForm) <> DialogResult.OK Then Exit Sub
            oForm.GetValues(bCancel, bContinue, dStart, dEnd)
            goGlobals.Mode = enuMode.LAB_MODE
            ' Continuing resumes the lab session with the dates already stored; a new session
            ' records its start and end dates, and its market date begins at the start date.
            If bContinue Then
                oLab.ContinueLabSession()
            Else
                goGlobals.LabModeStartDate = dStart
                goGlobals.LabModeEndDataDate = dEnd
                goGlobals.LabMarketDate = dStart
                ' The lab account (SimulationMode) opens with 50,000, as the paper broker reopens an
                ' account it resets (039 CPaperClient ResetAccount): no setting names the lab's capital.
                oLab.StartLabSession(SyvaNo.CAccountDatabase.LabModeAccountName, dStart, 50000)
            End If
            ' The world is rebuilt once the lab session has begun or resumed.
            goWorld.UpdateWorld(True)
        End If
        ' The check mark and the menus follow the mode as it stands after either branch.
        CType(moUI, IVTMDIMainUIPopup).mnuPopupPlaybackLabmodeChecked = goGlobals.Mode = enuMode.LAB_MODE
        moUI.EnableMenusForLabmode(goGlobals.Mode <> enuMode.LAB_MODE)
    End Sub

    Public Sub mnuPopupPositionsClosePositionClick() Implements IVTMDIMain.mnuPopupPositionsClosePositionClick
        ' The broker closes the position with an order (its trade plan is taken off first).
        Dim oPosition As IPosition = SelectedPosition()
        ' Nothing happens without an open position in the default account.
        If oPosition Is Nothing Then Exit Sub
        Dim sError As String = String.Empty
        ' The broker's error text is shown only when the close fails.
        If Not goBrokerManager.DefaultBroker.CloseSubPosition(oPosition, sError) Then MsgBox(sError, MsgBoxStyle.Exclamation)
    End Sub

    Public Sub mnuPopupPositionsPropertiesClick() Implements IVTMDIMain.mnuPopupPositionsPropertiesClick
        goBrokerManager.ShowPositionInfo()
    End Sub

    Public Sub mnuPopupPositionsCreateChartBookClick() Implements IVTMDIMain.mnuPopupPositionsCreateChartBookClick
        ' A chart book page of the open positions' symbols.
        Dim oWatch As IOTSignalWatch = moLaunch.moSignalWatch
        ' The page name is the translated "Positions", the same on every run.
        oWatch.CreatePage(TL("Positions"))
        For Each oPosition As IPosition In goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositions
            ' Every open sub-position of the default broker is charted at the main timeframe,
            ' whatever its account.
            oWatch.AddChart(TL("Positions"), oPosition.Symbol, goGlobals.MainPeriodicity, goGlobals.MainCompression, 0, 0, 0)
        Next
    End Sub

    Public Sub mnuPrintReportsClick() Implements IVTMDIMain.mnuPrintReportsClick
        ' The reports of the profile's strategies and timeframes (096's report setup).
        Dim asStrategies() As String = Nothing
        goVote.GetStrategyNames(asStrategies)
        Dim colTimeframes As New SortedList
        ' Timeframes are keyed by their description in a SortedList, so the report setup gets them
        ' ordered by that text, and two with the same description leave only the later one.
        For nIndex As Integer = 0 To goVote.NumPeriods - 1 : colTimeframes(goVote.Period(nIndex).Description) = goVote.Period(nIndex) : Next
        Dim tSettings As TypeAnalyzeSettings
        ' The analysis settings come from the default trade period of the main timeframe.
        goWorld.GetAnalyzeSettings(goTradePeriodMgr.DefaultTP(goGlobals.MainPeriodicity, goGlobals.MainCompression), goGlobals.MainPeriodicity, goGlobals.MainCompression, tSettings)
        Dim oForm As New VTReportingEngine110.frmReportSetup
        oForm.Initialize(goProfile.ProfileDatabase, goProfile.Name, asStrategies, colTimeframes, tSettings)
        ShowDialogForm(oForm)
    End Sub

    Public Sub mnuToolsClick() Implements IVTMDIMain.mnuToolsClick
        ' The Tools menu opens: its datafeed item tells whether the feed is connected.
        moUI.mnuToolsInitializeDatafeedCaption = If(VTProcess110.modMain.goDataServer.IsIntradayDataFeed(), TL("Reconnect Datafeed"), TL("Initialize Datafeed"))
    End Sub

    Public Sub mnuHelpDalrizaClubClick() Implements IVTMDIMain.mnuHelpDalrizaClubClick
        OpenWebPage("Club")
    End Sub

    Public Sub mnuHolidayEditClick() Implements IVTMDIMain.mnuHolidayEditClick
        goTradePeriodMgr.DoHolidaySettings()
    End Sub

    Public Sub mnuViewBrokerageClick() Implements IVTMDIMain.mnuViewBrokerageClick
        goBrokerManager.ShowAccountInfo()
        ' The check mark is set here and never cleared by this item.
        moUI.mnuViewBrokerageChecked = True
    End Sub

    Public Sub mnuViewQuickTradeClick() Implements IVTMDIMain.mnuViewQuickTradeClick
        ' The quick trade window of the active chart's symbol.
        If moActive Is Nothing OrElse moActive.Data Is Nothing Then Exit Sub
        ' Needs an active chart with data; that chart's series at its own timeframe is passed to
        ' the quick trade window.
        goBrokerManager.GlobalTradePlanManager.ShowQuickTrade(CType(moActive.Data.DPObject(moActive.Periodicity, moActive.Compression), CNSDPBase))
    End Sub

    Public Sub mnuViewPositionsClick() Implements IVTMDIMain.mnuViewPositionsClick
        goBrokerManager.ShowPositionInfo()
        moUI.mnuViewPositionsChecked = True
    End Sub

    Public Sub mnuViewFulcrumManagerClick() Implements IVTMDIMain.mnuViewFulcrumManagerClick
        goBrokerManager.GlobalFulcrumManager.ShowFulcrumList()
    End Sub

    Public Sub mnuViewTradeThrottleClick() Implements IVTMDIMain.mnuViewTradeThrottleClick
        ' Opens the throttle window for today with True as the second argument; the PrivoTra
        ' method item below opens the same window with False.
        goBrokerManager.GlobalTradePlanManager.ShowTradeThrottle(Today, True, False)
    End Sub

    Public Sub mnuViewPrivoTraMethodClick() Implements IVTMDIMain.mnuViewPrivoTraMethodClick
        ' The PrivoTra method chosen on the toolbar (the profile's settings) is shown.
        goBrokerManager.GlobalTradePlanManager.ShowTradeThrottle(Today, False, False)
    End Sub

    Public Sub mnuViewPrivoTraClick() Implements IVTMDIMain.mnuViewPrivoTraClick
        Dim oForm As New CyraLia.frmSwitchPrivoTraMethod
        oForm.DisplayForm()
    End Sub

    ''' <summary>The file is the open profile's (which File > Delete and File > New leave as it is).</summary>
    Private Function IsOpenProfile(ByVal sPath As String) As Boolean
        ' Both paths are made absolute and compared without regard to case, so a relative path and
        ' a differently cased full path to the same file match.
        Return String.Compare(IO.Path.GetFullPath(sPath), IO.Path.GetFullPath(goProfile.ProfileDatabase), True) = 0
    End Function

    Public Sub mnuFileDeleteClick(ByVal sProfile As String) Implements IVTMDIMain.mnuFileDeleteClick
        ' The profile chosen in the main window's dialog (none when cancelled), other than the open one, is deleted.
        Dim sPath As String = sProfile
        ' An empty path is the cancelled dialog.
        If Len(sPath) = 0 Then Exit Sub
        ' The open profile is refused before any confirmation; only a Yes below deletes the file.
        If IsOpenProfile(sPath) Then MsgBox(TL("The open profile can't be deleted."), MsgBoxStyle.Exclamation) : Exit Sub
        If MsgBox(TL("Delete the profile %1?", IO.Path.GetFileNameWithoutExtension(sPath)), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        IO.File.Delete(sPath)
        ' The profile list is rebuilt and the recent-file list updated with the profile that stays
        ' open.
        moUI.InitializeProfileList()
        moUI.UpdateRecentFileList(goProfile.ProfileDatabase)
    End Sub

    Public Sub mnuFileNewClick(ByVal sProfile As String) Implements IVTMDIMain.mnuFileNewClick
        ' A new profile, the file named in the main window's save dialog (none when cancelled), made empty and opened;
        ' a profile of that name, whose replacement the dialog asked, is replaced, other than the open one.
        If Len(sProfile) = 0 Then Exit Sub
        ' An existing file is deleted first, unless it is the open profile, so UpdateProfile
        ' starts from no file.
        If IO.File.Exists(sProfile) Then
            If IsOpenProfile(sProfile) Then MsgBox(TL("The open profile can't be replaced."), MsgBoxStyle.Exclamation) : Exit Sub
            IO.File.Delete(sProfile)
        End If
        ' The launcher switches to the new path, then the focus list is refreshed for it.
        CType(moLaunch, IOTProcessCallback).UpdateProfile(sProfile)
        RefreshFocusList()
    End Sub

    Public Sub mnuFileOpenClick(ByVal sProfile As String) Implements IVTMDIMain.mnuFileOpenClick
        ' The profile chosen in the main window's dialog (none when cancelled).
        If Len(sProfile) > 0 Then mnuFileOpenProfileClick(sProfile)
    End Sub

    Public Sub mnuFileOpenProfileClick(ByVal sProfileName As String) Implements IVTMDIMain.mnuFileOpenProfileClick
        ' A name holding a slash or backslash is used as a path; any other is a file under
        ' PROFILES, so "Growth" becomes AppPath & "PROFILES\Growth.vtp".
        Dim sPath As String = If(sProfileName.Contains("\") OrElse sProfileName.Contains("/"), sProfileName, AppPath & "PROFILES\" & sProfileName & ".vtp")
        ' A missing file brings a message and the open profile stays.
        If Not IO.File.Exists(sPath) Then MsgBox(TL("The profile %1 doesn't exist.", sProfileName), MsgBoxStyle.Exclamation) : Exit Sub
        CType(moLaunch, IOTProcessCallback).UpdateProfile(sPath)
        RefreshFocusList()
    End Sub

    ''' <summary>
    ''' The menu caption becomes the file name: caption X opens Lists\US\X.vtp under AppPath,
    ''' through the same import path as any file.
    ''' </summary>
    Public Sub mnuFileImportListClick(ByVal sCaption As String) Implements IVTMDIMain.mnuFileImportListClick
        ' A symbol list of Lists\US (the menu item's name) joins the focus list.
        ImportSymbolFile(AppPath & "Lists\US\" & sCaption & ".vtp")
    End Sub

    Public Sub mnuFileImportFromOtherProductsClick(ByVal bScans As Boolean, ByVal sFile As String) Implements IVTMDIMain.mnuFileImportFromOtherProductsClick
        If bScans Then
            ' The scans item needs the market scans object; without it the click does nothing.
            If Not goMarketScans Is Nothing Then CType(moLaunch, IOTProcessCallback).InitializeServerScans()
        ElseIf Len(sFile) > 0 Then
            ImportSymbolFile(sFile)
        End If
    End Sub

    Public Sub mnuFileImportBrowseClick(ByVal sFile As String) Implements IVTMDIMain.mnuFileImportBrowseClick
        If Len(sFile) > 0 Then ImportSymbolFile(sFile)
    End Sub

    Public Sub mnuFileSaveAsClick(ByVal sProfile As String) Implements IVTMDIMain.mnuFileSaveAsClick
        ' The open profile is copied to the file named in the main window's save dialog (none when cancelled), which then opens.
        If Len(sProfile) = 0 Then Exit Sub
        Dim sTo As String = sProfile
        ' The profile database is closed before the file is copied, and the copy overwrites any
        ' file of that name.
        goGlobals.gdbProfile.Close()
        IO.File.Copy(goProfile.ProfileDatabase, sTo, True)
        ' The copy, not the original, is the open profile from here on.
        CType(moLaunch, IOTProcessCallback).UpdateProfile(sTo)
    End Sub

    Public Sub mnuEditSymbolListClick() Implements IVTMDIMain.mnuEditSymbolListClick
        Dim oForm As New CyraLia.frmSymbolList
        oForm.Initialize(goProfile.ProfileDatabase)
        ' World and list are rebuilt only when the form reports a change.
        If oForm.ShowForm() Then goWorld.UpdateWorld(True) : RefreshFocusList()
    End Sub

    Public Sub mnuEditTransformClick() Implements IVTMDIMain.mnuEditTransformClick
        ' The transform's settings (089's window over goTransform); the symbols are laid out anew by them.
        Using oForm As New CyraLia.frmEditTransform
            ' The Using block disposes the form after either result.
            If ShowDialogForm(oForm) = DialogResult.OK Then goWorld.Transform()
        End Using
    End Sub

    Public Sub mnuToolsOptionsClick() Implements IVTMDIMain.mnuToolsOptionsClick
        ' The chart controls are set up again whatever the dialog's result.
        ShowDialogForm(New CyraLia.frmOptions)
        CType(moLaunch, IOTProcessCallback).SetupChartControls()
    End Sub

    Public Sub mnuToolsImportPriorSettingsClick() Implements IVTMDIMain.mnuToolsImportPriorSettingsClick
        Dim oForm As New CyraLia.frmImportSettings
        ' The dialog shows only when Initialize succeeds.
        If oForm.Initialize(False, True) Then ShowDialogForm(oForm)
    End Sub

    Public Sub mnuToolsMoneyZoneClick() Implements IVTMDIMain.mnuToolsMoneyZoneClick
        ' The Money Zone of the selected symbol (the chart library's module).
        Dim tSymbol As tSymbol = SelectedSymbol()
        ' The module is created once, bound to the main window's handle, and kept in goGlobals for
        ' every later call.
        If goGlobals.goMoneyZoneModule Is Nothing Then
            Dim oMoneyZone As New CyraLia.CMoneyZone
            oMoneyZone.Initialize(goMainWindow.Handle, True)
            goGlobals.goMoneyZoneModule = oMoneyZone
        End If
        ' It opens for the selected symbol, which is empty when nothing is selected and no chart
        ' is active.
        goGlobals.goMoneyZoneModule.ShowUI(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType)
    End Sub

    Public Sub mnuToolsTradeScopeClick() Implements IVTMDIMain.mnuToolsTradeScopeClick
        ' The TradeScope manager's window (the voting engine's).
        Dim oTradeScope As New VTVotingEngine110.CTradeScopeManager
        ' The window shows only when the manager initialises with the data-provider manager.
        If oTradeScope.Initialize(moLaunch.moDPMgr) Then oTradeScope.DisplayTradeScope()
    End Sub

    Public Sub mnuToolsInitializeDatafeedClick() Implements IVTMDIMain.mnuToolsInitializeDatafeedClick
        ' The data settings' feed is signed in to (again while the user asks to retry); once signed in, the symbols' data is streamed.
        Dim sService, sUser, sPassword, sLibrary, sProgID, sFeed, sHost As String
        Dim nTimeout As Short
        ' The login details of the data settings are read through the callback.
        CType(moLaunch, IOTProcessCallback).GetLoginInfo(sService, sUser, sPassword, sLibrary, sProgID, sFeed, sHost, nTimeout)
        ' InitializeRealtime is called again as long as it returns True; the loop has no body.
        Do While VTProcess110.modMain.goDataServer.InitializeRealtime(sService, sFeed, sLibrary, sProgID, sHost, sUser, sPassword, nTimeout)
        Loop
        ' Success is judged by RTInitialized, not by the loop's last result; only then is
        ' streaming started and the caption changed.
        If VTProcess110.modMain.goDataServer.RTInitialized Then
            VTProcess110.modMain.goDataServer.StartRTProcessing(True)
            moUI.mnuToolsInitializeDatafeedCaption = TL("Reconnect Datafeed")
        End If
    End Sub

    Public Sub mnuToolsDisconnectClick() Implements IVTMDIMain.mnuToolsDisconnectClick
        ' Processing is stopped first, then the connection closed, and the caption goes back to
        ' the initialize wording.
        VTProcess110.modMain.goDataServer.StopRTProcessing()
        VTProcess110.modMain.goDataServer.CloseConnection()
        moUI.mnuToolsInitializeDatafeedCaption = TL("Initialize Datafeed")
    End Sub

    Public Sub mnuToolsEnableGeometryServerClick() Implements IVTMDIMain.mnuToolsEnableGeometryServerClick
        SetGeometryServer(True)
    End Sub

    Public Sub mnuToolsDisableGeometryServerClick() Implements IVTMDIMain.mnuToolsDisableGeometryServerClick
        SetGeometryServer(False)
    End Sub

    Public Sub mnuHelpManualClick(ByVal sPath As String) Implements IVTMDIMain.mnuHelpManualClick
        OpenDocument(sPath)
    End Sub

    Public Sub mnuHelpContentsClick() Implements IVTMDIMain.mnuHelpContentsClick
        OpenDocument(AppPath & "Manuals\VelmeVik.chm")
    End Sub

    Public Sub mnuHelpIndicatorsSystemsClick() Implements IVTMDIMain.mnuHelpIndicatorsSystemsClick
        OpenDocument(AppPath & "Manuals\Indicators and Systems.pdf")
    End Sub

    Public Sub mnuWhatsNewClick() Implements IVTMDIMain.mnuWhatsNewClick
        ' The release's news (frmUpdateRelease of the chart library).
        ShowDialogForm(New CyraLia.frmUpdateRelease)
    End Sub

    Public Sub mnuHelpTutorialsClick() Implements IVTMDIMain.mnuHelpTutorialsClick
        Dim oForm As New CyraLia.frmQuickStart
        oForm.Display()
    End Sub

    Public Sub mnuHelpVelmeVikHomeClick() Implements IVTMDIMain.mnuHelpVelmeVikHomeClick
        OpenWebPage("Home")
    End Sub

    Public Sub mnuHelpTechnicalSupportClick() Implements IVTMDIMain.mnuHelpTechnicalSupportClick
        OpenWebPage("Support")
    End Sub

    Public Sub mnuHelpForumClick() Implements IVTMDIMain.mnuHelpForumClick
        OpenWebPage("Forum")
    End Sub

    Public Sub mnuHelpRegistrationClick() Implements IVTMDIMain.mnuHelpRegistrationClick
        ' The user's ID and password go to the vendor's licence server (the web service's customer
        ' lookup), which gives the customer's name and CD keys; it refuses here: the licence stays as it is.
        Dim sDalrizaID As String = goGlobals.goIni.LoadData("Registration", "DalrizaID", ""), sPassword As String = String.Empty
        Dim oForm As New CyraLia.frmGetMyCDKeys
        ' A cancelled form ends here, before any lookup.
        If Not oForm.ShowUI(sDalrizaID, sPassword) Then Exit Sub
        Dim bAnyNewKey, bGXTrader As Boolean, sName As String = String.Empty, lCustNum As Integer, sDalrizaPW As String = String.Empty
        ' The lookup fills the new-key flag, the name, the customer number, the other flag and the
        ' stored password by reference.
        Dim bFound As Boolean = CType(moLaunch.moSignalWatch, IOTSignalWatch).GetMyCDKeys(sDalrizaID, sPassword, bAnyNewKey, sName, lCustNum, bGXTrader, sDalrizaPW)
        oForm.HideUI()
        ' On refusal nothing is saved and the message names the ID tried.
        If Not bFound Then
            MsgBox(TL("The registration of %1 was not accepted.", sDalrizaID), MsgBoxStyle.Exclamation, TL("Registration"))
            Exit Sub
        End If
        ' The ID, the password the lookup returned and the name are saved under [Registration].
        goGlobals.goIni.SaveData("Registration", "DalrizaID", sDalrizaID)
        goGlobals.goIni.SaveData("Registration", "DalrizaPW", sDalrizaPW)
        goGlobals.goIni.SaveData("Registration", "Name", sName)
        ' Security is initialised again only when a new key came back.
        If bAnyNewKey Then moLaunch.moSecurity.Initialize()
    End Sub

    Public Sub mnuHelpAboutClick() Implements IVTMDIMain.mnuHelpAboutClick
        Dim oForm As New CyraLia.frmAbout
        oForm.Display(CType(moLaunch, IOTProcessCallback).Edition(False))
    End Sub

    Public Sub mnuTestAllFullRunClick() Implements IVTMDIMain.mnuTestAllFullRunClick
        ' Each Test item only arms the timer with a name; RunTestStep maps the names to its cases,
        ' several of which share one case.
        StartTest("AllFull")
    End Sub

    Public Sub mnuTestAllShortRunClick() Implements IVTMDIMain.mnuTestAllShortRunClick
        StartTest("AllShort")
    End Sub

    Public Sub mnuTestAlertsClick() Implements IVTMDIMain.mnuTestAlertsClick
        StartTest("Alerts")
    End Sub

    Public Sub mnuTestChartBookClick() Implements IVTMDIMain.mnuTestChartBookClick
        StartTest("ChartBook")
    End Sub

    Public Sub mnuTestChartingClick() Implements IVTMDIMain.mnuTestChartingClick
        StartTest("Charting")
    End Sub

    Public Sub mnuTestDataFeedsClick() Implements IVTMDIMain.mnuTestDataFeedsClick
        StartTest("DataFeeds")
    End Sub

    Public Sub mnuTestSizingClick() Implements IVTMDIMain.mnuTestSizingClick
        StartTest("Sizing")
    End Sub

    Public Sub mnuTestSmokeClick() Implements IVTMDIMain.mnuTestSmokeClick
        StartTest("Smoke")
    End Sub

    Public Sub mnuTestFullTestClick() Implements IVTMDIMain.mnuTestFullTestClick
        StartTest("Full")
    End Sub

    Public Sub mnuTestTBOsClick() Implements IVTMDIMain.mnuTestTBOsClick
        StartTest("TBOs")
    End Sub

    Public Sub mnuTestProfilesClick() Implements IVTMDIMain.mnuTestProfilesClick
        StartTest("Profiles")
    End Sub

    Public Sub mnuTestLocaleSetToInternationalClick() Implements IVTMDIMain.mnuTestLocaleSetToInternationalClick
        ' Numbers and dates in a European culture, to test the program's parsing.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        ' The two locale items are kept exclusive by setting both check marks each time; the
        ' culture changes on the current thread only.
        moUI.mnuTestLocaleSetToInternationalChecked = True
        moUI.mnuTestLocaleResetToEnglishChecked = False
    End Sub

    Public Sub mnuTestLocaleResetToEnglishClick() Implements IVTMDIMain.mnuTestLocaleResetToEnglishClick
        ' Back to en-US on the current thread, with the check marks swapped.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        moUI.mnuTestLocaleSetToInternationalChecked = False
        moUI.mnuTestLocaleResetToEnglishChecked = True
    End Sub

    Public Sub mnuTestEditListClick() Implements IVTMDIMain.mnuTestEditListClick
        StartTest("EditList")
    End Sub

    Public Sub mnuTestErrorHandlingSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingSolvedClick
        ' The empty library name takes the base library's branch.
        TestErrorHandling("", True)
    End Sub

    Public Sub mnuTestErrorHandlingUnsolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingUnsolvedClick
        TestErrorHandling("", False)
    End Sub

    Public Sub mnuTestErrorHandlingExchangeMgrSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingExchangeMgrSolvedClick
        ' ExchangeMgr has no case of its own and reaches the base library's handler.
        TestErrorHandling("ExchangeMgr", True)
    End Sub

    Public Sub mnuTestErrorHandlingExchangeMgrUnSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingExchangeMgrUnSolvedClick
        TestErrorHandling("ExchangeMgr", False)
    End Sub

    Public Sub mnuTestErrorHandlingGraphsSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingGraphsSolvedClick
        TestErrorHandling("Graphs", True)
    End Sub

    Public Sub mnuTestErrorHandlingGraphsUnsolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingGraphsUnsolvedClick
        TestErrorHandling("Graphs", False)
    End Sub

    Public Sub mnuTestErrorHandlingIndicatorSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingIndicatorSolvedClick
        TestErrorHandling("Indicator", True)
    End Sub

    Public Sub mnuTestErrorHandlingIndicatorUnsolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingIndicatorUnsolvedClick
        TestErrorHandling("Indicator", False)
    End Sub

    Public Sub mnuTestErrorHandlingMeasureSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingMeasureSolvedClick
        TestErrorHandling("Measure", True)
    End Sub

    Public Sub mnuTestErrorHandlingMeasureUnsolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingMeasureUnsolvedClick
        TestErrorHandling("Measure", False)
    End Sub

    Public Sub mnuTestErrorHandlingLoadSaveSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingLoadSaveSolvedClick
        ' LoadSave has no case of its own and reaches the base library's handler.
        TestErrorHandling("LoadSave", True)
    End Sub

    Public Sub mnuTestErrorHandlingLoadSaveUnsolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingLoadSaveUnsolvedClick
        TestErrorHandling("LoadSave", False)
    End Sub

    Public Sub mnuTestErrorHandlingControlsSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingControlsSolvedClick
        TestErrorHandling("Controls", True)
    End Sub

    Public Sub mnuTestErrorHandlingControlsUnsolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingControlsUnsolvedClick
        TestErrorHandling("Controls", False)
    End Sub

    Public Sub mnuTestErrorHandlingReportingEngineSolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingReportingEngineSolvedClick
        TestErrorHandling("ReportingEngine", True)
    End Sub

    Public Sub mnuTestErrorHandlingReportingEngineUnsolvedClick() Implements IVTMDIMain.mnuTestErrorHandlingReportingEngineUnsolvedClick
        TestErrorHandling("ReportingEngine", False)
    End Sub

    Public Sub mnuTestExchangeInfoClick() Implements IVTMDIMain.mnuTestExchangeInfoClick
        StartTest("ExchangeInfo")
    End Sub

    Public Sub mnuTestFileMenusClick() Implements IVTMDIMain.mnuTestFileMenusClick
        StartTest("FileMenus")
    End Sub

    Public Sub mnuTestGraphicalObjectsClick() Implements IVTMDIMain.mnuTestGraphicalObjectsClick
        StartTest("GraphicalObjects")
    End Sub

    Public Sub mnuTestIndicatorsClick() Implements IVTMDIMain.mnuTestIndicatorsClick
        StartTest("Indicators")
    End Sub

    Public Sub mnuTestLinksClick() Implements IVTMDIMain.mnuTestLinksClick
        StartTest("Links")
    End Sub

    Public Sub mnuTestTransformsClick() Implements IVTMDIMain.mnuTestTransformsClick
        StartTest("Transforms")
    End Sub

    Public Sub mnuTestMeasurementsAllShortRunClick() Implements IVTMDIMain.mnuTestMeasurementsAllShortRunClick
        StartTest("MeasurementsShort")
    End Sub

    Public Sub mnuTestMeasurementsAllFullRunClick() Implements IVTMDIMain.mnuTestMeasurementsAllFullRunClick
        StartTest("MeasurementsFull")
    End Sub

    Public Sub mnuTestMeasurementSpecificClick(ByVal sMeasurement As String) Implements IVTMDIMain.mnuTestMeasurementSpecificClick
        StartTest("Measurement:" & sMeasurement)
    End Sub

    Public Sub mnuTestUserInterfaceRandomClick() Implements IVTMDIMain.mnuTestUserInterfaceRandomClick
        StartTest("UIRandom")
    End Sub

    Public Sub mnuTestUserInterfaceSpecificRandomClick() Implements IVTMDIMain.mnuTestUserInterfaceSpecificRandomClick
        StartTest("UISpecific")
    End Sub

    Public Sub mnuTestPageUpDownClick() Implements IVTMDIMain.mnuTestPageUpDownClick
        StartTest("PageUpDown")
    End Sub

    Public Sub mnuPopupAlertsEditClick() Implements IVTMDIMain.mnuPopupAlertsEditClick
        Dim oAlert As IAlert = SelectedAlert()
        ' Edit and Delete act on the first alert matching the selected symbol or its group; with
        ' no match nothing happens.
        If Not oAlert Is Nothing Then AlertMgr().EditAlert(oAlert.AlertID)
    End Sub

    Public Sub mnuPopupAlertsDeleteClick() Implements IVTMDIMain.mnuPopupAlertsDeleteClick
        Dim oAlert As IAlert = SelectedAlert()
        If Not oAlert Is Nothing Then AlertMgr().RemoveAlert(oAlert.AlertID)
    End Sub

    Public Sub mnuPopupAlertsDeleteAllClick() Implements IVTMDIMain.mnuPopupAlertsDeleteAllClick
        ' Every alert goes, fired or not.
        DeleteAlerts(Function(a) True)
    End Sub

    Public Sub mnuPopupAlertsPlotFloatingChart() Implements IVTMDIMain.mnuPopupAlertsPlotFloatingChart
        Dim oAlert As IAlert = SelectedAlert()
        ' The alert's Symbol text goes to PlotFloating, which resolves it before opening a window.
        If Not oAlert Is Nothing Then PlotFloating(oAlert.Symbol)
    End Sub

    Public Sub mnuPopupLoadAllDataClick() Implements IVTMDIMain.mnuPopupLoadAllDataClick
        VTProcess110.modMain.goDataServer.RequestLoadAllDataEx(True)
    End Sub

    Public Sub mnuPopupAlertsDeleteAllWatchlistItemsClick() Implements IVTMDIMain.mnuPopupAlertsDeleteAllWatchlistItemsClick
        Dim colWatch As INSCollection = AlertMgr().WatchList
        ' Walked from the last index down, so removing an item does not shift the items still to
        ' be visited.
        For nIndex As Integer = colWatch.Count - 1 To 0 Step -1
            ' Each watch-list item is a tSymbol whose parts identify the item to remove.
            Dim tSymbol As tSymbol = CType(colWatch(nIndex), tSymbol)
            AlertMgr().RemoveWatchListItem(tSymbol.sSymbol, tSymbol.sGroup, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType)
        Next
    End Sub

    Public Sub mnuPopupAlertsDeleteAllFiredClick() Implements IVTMDIMain.mnuPopupAlertsDeleteAllFiredClick
        ' Fired alerts only; alerts that have not fired stay.
        DeleteAlerts(Function(a) CType(a, VTBrokerageEngine110.CVTAlert).Fired)
    End Sub

    Public Sub mnuPopupAlertsDeleteAllAcknowledgedClick() Implements IVTMDIMain.mnuPopupAlertsDeleteAllAcknowledgedClick
        ' Fired and acknowledged alerts only.
        DeleteAlerts(Function(a) CType(a, VTBrokerageEngine110.CVTAlert).Fired AndAlso CType(a, VTBrokerageEngine110.CVTAlert).Acknowledged)
    End Sub

    Public Sub mnuPopupAlertsDeleteAllUnacknowledgedClick() Implements IVTMDIMain.mnuPopupAlertsDeleteAllUnacknowledgedClick
        ' Fired alerts not yet acknowledged; an alert that has not fired is not deleted by this
        ' item.
        DeleteAlerts(Function(a) CType(a, VTBrokerageEngine110.CVTAlert).Fired AndAlso Not CType(a, VTBrokerageEngine110.CVTAlert).Acknowledged)
    End Sub

    Public Sub mnuPopupFLPlotClick() Implements IVTMDIMain.mnuPopupFLPlotClick
        Dim tSymbol As tSymbol = SelectedSymbol()
        ' A chart opens only for a non-empty symbol, at the main timeframe.
        If Len(tSymbol.sSymbol) > 0 Then OpenChart(tSymbol, goGlobals.MainPeriodicity, goGlobals.MainCompression)
    End Sub

    Public Sub mnuPopupFLPlotFloatingClick() Implements IVTMDIMain.mnuPopupFLPlotFloatingClick
        PlotFloating(SelectedSymbol().sSymbol)
    End Sub

    Public Sub mnuPopupFLCreateChartBookClick() Implements IVTMDIMain.mnuPopupFLCreateChartBookClick
        ' A chart book page of the selected group's symbols.
        Dim sGroup As String = SelectedGroup()
        ' Without a group no page is made; a group's page is named after the group.
        If Len(sGroup) = 0 Then Exit Sub
        Dim oWatch As IOTSignalWatch = moLaunch.moSignalWatch
        oWatch.CreatePage(sGroup)
        ' Members are picked by group name without regard to case and each charted at the main
        ' timeframe.
        For Each tSymbol As tSymbol In AllSymbols().Where(Function(t) String.Compare(t.sGroup, sGroup, True) = 0)
            oWatch.AddChart(sGroup, tSymbol.sSymbol, goGlobals.MainPeriodicity, goGlobals.MainCompression, 0, 0, 0)
        Next
    End Sub

    Public Sub mnuPopupReloadClick() Implements IVTMDIMain.mnuPopupReloadClick
        Dim tSymbol As tSymbol = SelectedSymbol()
        If Len(tSymbol.sSymbol) = 0 Then Exit Sub
        ' The forced download is queued at the main timeframe rather than run here.
        QueueSymbol(tSymbol, goGlobals.MainPeriodicity, goGlobals.MainCompression, enuSymbolCommand.enuSymbolDownloadDataForced)
    End Sub

    Public Sub mnuPopupReloadAllDataClick() Implements IVTMDIMain.mnuPopupReloadAllDataClick
        ' All data is reloaded first, then the chart book.
        VTProcess110.modMain.goDataServer.ReloadAllData(False, True)
        CType(moLaunch, IOTProcessCallback).ChartBookReload(True, String.Empty)
    End Sub

    Public Sub mnuPopupLeadingIndicatorPropertiesClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorPropertiesClick
        goEasySetupManager.Edit()
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupLeadingIndicatorEnableClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorEnableClick
        SetLeadingIndicator(SelectedGroup(), True)
    End Sub

    Public Sub mnuPopupLeadingIndicatorSilenceClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorSilenceClick
        SetLeadingIndicator(SelectedGroup(), False)
    End Sub

    Public Sub mnuPopupLeadingIndicatorEnableAllClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorEnableAllClick
        ' Each distinct group name gets the flag, and each SetLeadingIndicator call refreshes the
        ' list, so ten groups mean ten refreshes.
        For Each sGroup As String In AllSymbols().Select(Function(t) t.sGroup).Distinct() : SetLeadingIndicator(sGroup, True) : Next
        ' The Enable All check follows the last of the two commands used.
        CType(moUI, IVTMDIMainUIPopup).mnuPopupLeadingIndicatorEnableAllChecked = True
    End Sub

    Public Sub mnuPopupLeadingIndicatorSilenceAllClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorSilenceAllClick
        For Each sGroup As String In AllSymbols().Select(Function(t) t.sGroup).Distinct() : SetLeadingIndicator(sGroup, False) : Next
        CType(moUI, IVTMDIMainUIPopup).mnuPopupLeadingIndicatorEnableAllChecked = False
    End Sub

    Public Sub mnuPopupLeadingIndicatorAddClockClick(ByVal sMap As String) Implements IVTMDIMain.mnuPopupLeadingIndicatorAddClockClick
        ' The easy setup named (the map) shows as a clock: it becomes the default setup.
        goEasySetupManager.DefaultSetup = sMap
        ' Saved at once, so the refresh that follows shows the new default setup.
        goEasySetupManager.Save()
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupLeadingIndicatorNewClockClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorNewClockClick
        goEasySetupManager.Edit()
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupLeadingIndicatorRemoveClockClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorRemoveClockClick
        ' An empty default setup removes the clock; it is saved before the refresh.
        goEasySetupManager.DefaultSetup = String.Empty
        goEasySetupManager.Save()
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupLeadingIndicatorEnableGeometryServerClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorEnableGeometryServerClick
        SetGeometryServer(True)
    End Sub

    Public Sub mnuPopupLeadingIndicatorDisableGeometryServerClick() Implements IVTMDIMain.mnuPopupLeadingIndicatorDisableGeometryServerClick
        SetGeometryServer(False)
    End Sub

    ''' <summary>
    ''' Calls the lab mode item, so in lab mode this ends the session, and otherwise it shows the
    ''' lab's begin dialog.
    ''' </summary>
    Public Sub mnuPopupPlaybackPropertiesClick() Implements IVTMDIMain.mnuPopupPlaybackPropertiesClick
        ' The playback's speed and start (the lab mode's settings).
        mnuPopupPlaybackLabmodeClick()
    End Sub

    Public Sub mnuPopupPlaybackPauseClick() Implements IVTMDIMain.mnuPopupPlaybackPauseClick
        ' Only the timer stops; mbPlayback and the playback date stay, so Play goes on from the
        ' same bar.
        moUI.tmrAnimationEnabled = False
    End Sub

    Public Sub mnuPopupPlaybackPlayClick() Implements IVTMDIMain.mnuPopupPlaybackPlayClick
        ' The first step after an unset date begins a chart's width before the last bar.
        mbPlayback = True
        moUI.tmrAnimationEnabled = True
    End Sub

    Public Sub mnuPopupPlaybackStopClick() Implements IVTMDIMain.mnuPopupPlaybackStopClick
        ' The date goes back to MinValue so the next Play starts over, and the chart date is
        ' cleared and the chart book reloaded; the timer is not touched here, and StepPlayback
        ' turns it off itself after calling this.
        mbPlayback = False
        mdPlaybackDate = Date.MinValue
        CType(moLaunch, IOTProcessCallback).ChartDate = Date.MinValue
        CType(moLaunch, IOTProcessCallback).ChartBookReload(True, String.Empty)
    End Sub

    ''' <summary>
    ''' The playback's step (the animation timer while playing): the charts move on one bar, up to
    ''' the playback's date (the right edge of each chart, or its history bar as Tools > Options'
    ''' Playback says); from the start it begins a chart's width before the last bar, and at the
    ''' last bar it stops.
    ''' </summary>
    Private Sub StepPlayback()
        ' The active window's chart drives the playback; with no active chart, no series or no
        ' bars the tick does nothing.
        Dim oChart As IGalmeLia = If(moActive Is Nothing, Nothing, CType(moActive.Chart, IGalmeLia))
        If oChart Is Nothing OrElse oChart.DP Is Nothing OrElse oChart.DP.NumRec = 0 Then Exit Sub
        Dim oDP As IOTDP = oChart.DP
        ' In the lab mode the playback goes on from the lab's present up to the session's end date.
        Dim bLab As Boolean = goGlobals.Mode = enuMode.LAB_MODE
        ' In lab mode the step starts from the lab's market date instead of the playback's own
        ' date.
        If bLab Then mdPlaybackDate = goGlobals.LabMarketDate
        ' With no date yet, the step starts one chart width before the last bar: 500 bars with 100
        ' shown gives index 399, and the next tick takes the bar after that date, 400. Math.Max
        ' keeps a short series at 0: 50 bars with 100 shown gives 0, not -51.
        Dim nRec As Integer = If(mdPlaybackDate = Date.MinValue, Math.Max(0, oDP.NumRec - 1 - oChart.NumRec), oDP.FindRecordByDate(mdPlaybackDate) + 1)
        ' Before the first bar, past the last, or in lab mode past the session's end date,
        ' playback stops and the timer is turned off.
        If nRec < 0 OrElse nRec >= oDP.NumRec OrElse (bLab AndAlso oDP.Date(nRec) > goGlobals.LabModeEndDataDate) Then
            mnuPopupPlaybackStopClick()
            moUI.tmrAnimationEnabled = False
            Exit Sub
        End If
        ' The new bar's date is kept and, in lab mode, also becomes the lab's market date.
        mdPlaybackDate = oDP.Date(nRec)
        If bLab Then goGlobals.LabMarketDate = mdPlaybackDate
        ' The Options setting is read again on each tick, so a change takes effect at the next
        ' bar.
        Dim bHistoryBar As Boolean = goGlobals.goIni.LoadData("Options", "UseHistoryBar", False)
        For Each oWindow As CChartWindow In mcolWindows.Values
            ' Every chart window, whatever its symbol, is moved to the same date, by its history
            ' bar or by its right edge, and drawn again.
            If bHistoryBar Then oWindow.Chart.HistoryBarDate = mdPlaybackDate Else oWindow.Chart.RightDate = mdPlaybackDate
            oWindow.Render()
        Next
        ' The bar shown is the lab's next: the lab account's orders, plans and throttle work on it.
        If bLab Then goBrokerManager.LabControl.AdvanceBar(goGlobals.MainPeriodicity, goGlobals.MainCompression, False) : goBrokerManager.LabControl.PrivoTraAutoTrade()
    End Sub

    Public Sub mnuPopupPlaybackStartGameModeClick() Implements IVTMDIMain.mnuPopupPlaybackStartGameModeClick
        ' A game session of the trading simulator's server, run by this instructor.
        StartInstructorGame()
    End Sub

    Public Sub mnuPopupPlaybackStartGameModeAsStudentClick() Implements IVTMDIMain.mnuPopupPlaybackStartGameModeAsStudentClick
        StartStudentGame()
    End Sub

    Public Sub mnuPopupTransformMultiplierEndSimulationClick() Implements IVTMDIMain.mnuPopupTransformMultiplierEndSimulationClick
        ' The trading session is stopped only by an instructor inside a session; the broker's game
        ' session, when there is one, ends either way, and the mode returns to real.
        If Not moSimulator Is Nothing AndAlso moSimulator.InSimulationSession AndAlso moSimulator.IsInstructor Then moSimulator.StopTradingSession()
        If Not goBrokerManager.GameControl Is Nothing Then goBrokerManager.GameControl.EndGameSession()
        goGlobals.ServerGameMode = False
        goGlobals.Mode = enuMode.REAL_MODE
    End Sub

    Public Sub mnuPopupAddAlertClick(ByVal bGroup As Boolean) Implements IVTMDIMain.mnuPopupAddAlertClick
        ' A price alert on the selected symbol (its group's symbols for a group).
        Dim tSymbol As tSymbol = SelectedSymbol()
        ' Nothing happens without a selected symbol.
        If Len(tSymbol.sSymbol) = 0 Then Exit Sub
        Dim nAlertID As Integer
        Dim oSymbol As INSSymbol = CType(moLaunch.moSignalWatch, IOTSignalWatch).GetSymbol(tSymbol.sSymbol, tSymbol.sCountry)
        If bGroup Then
            Dim atSymbols() As tSymbol = Nothing, nNum As Integer
            ' The group's symbols come from the signal watch's list for the selected symbol's
            ' group and go to the group alert as parallel arrays of symbol, country, exchange and
            ' type.
            CType(moLaunch.moSignalWatch, IOTSignalWatch).GetListSymbols(tSymbol.sGroup, False, atSymbols, nNum)
            goAlertManager.AddGroupAlert(tSymbol.sGroup, atSymbols.Select(Function(t) t.sSymbol).ToArray(), atSymbols.Select(Function(t) t.sCountry).ToArray(), atSymbols.Select(Function(t) t.sExchange).ToArray(), atSymbols.Select(Function(t) t.nSymbolType).ToArray(), nAlertID)
        ElseIf Not oSymbol Is Nothing Then
            ' A single alert is set at the last daily close, which is 0 when there is no data; a
            ' symbol the signal watch doesn't return gets no alert.
            goAlertManager.AddRegularAlert(oSymbol, LastPrice(tSymbol), True, nAlertID)
        End If
    End Sub

    Public Sub mnuPopupAddGroupClick() Implements IVTMDIMain.mnuPopupAddGroupClick
        ' A group (a new NVIndustry) with the selected symbol, or empty until symbols join it.
        Dim sGroup As String = InputBox(TL("Group:"), TL("Add Group"))
        ' A blank name cancels.
        If Len(Trim(sGroup)) = 0 Then Exit Sub
        Dim tSymbol As tSymbol = SelectedSymbol()
        ' With a symbol selected it moves into the new group; otherwise the group only becomes the
        ' selected one.
        If Len(tSymbol.sSymbol) > 0 Then MoveToGroup(tSymbol, sGroup)
        CType(goWorld, CWorld).SelectedGroup = sGroup
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupAddMarketScanGroupClick() Implements IVTMDIMain.mnuPopupAddMarketScanGroupClick
        ' A group of a MarketScans scan's symbols: the scan chosen in 092's dialog among the scans' manager's lists.
        If goMarketScans Is Nothing Then Exit Sub
        Dim sGroup As String = String.Empty, sScan As String = String.Empty, sScanId As String = String.Empty
        Using oForm As New QuariVex.frmAddMarketScansGroup
            ' The form is disposed when the Using block ends, after its values are out.
            If Not oForm.GetMarketScan(sGroup, sScan, sScanId) Then Exit Sub
        End Using
        Dim atSymbols() As tSymbol = Nothing
        ' The scan's symbols are fetched by its scan ID, not by its name.
        goMarketScans.GetListSymbols(sScanId, atSymbols)
        AddGroup(sGroup, atSymbols)
    End Sub

    ''' <summary>The symbols (as the profile, the symbols database or else the name given knows them) join the focus list in the group.</summary>
    Private Sub AddGroup(ByVal sGroup As String, ByVal atSymbols As IEnumerable(Of tSymbol))
        For Each tFound As tSymbol In atSymbols
            Dim tDP, tSymbol As tSymbol
            ' Each symbol is resolved as a stock with the country and exchange given; unresolved
            ' ones are skipped, and resolved ones are copied into the group while staying in their
            ' own.
            If CType(moLaunch, IOTProcessCallback).ResolveSymbolEx(tFound.sSymbol, tFound.sCountry, tFound.sExchange, enuSymbolType.enuSymbolTypeStock, tDP, tSymbol) Then MoveToGroup(tSymbol, sGroup, True)
        Next
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupAddCorrelatedGroupClick() Implements IVTMDIMain.mnuPopupAddCorrelatedGroupClick
        ' A group for the selected symbol: its peers as the analytics server ranks them (092's window,
        ' signed in with the user of the data settings) join the focus list under the group's name.
        Dim sUser As String = String.Empty, sPassword As String = String.Empty
        ' The login is the one the database utilities keep.
        CDBUtils.GetNSLogin(sUser, sPassword)
        Dim sSymbol As String = SelectedSymbol().sSymbol, sGroup As String = String.Empty, atSymbols() As tSymbol = Nothing, nNumSymbols As Integer
        ' Cancelling adds nothing; False asks the form for the symbol's peers, where the ETF item
        ' passes True.
        If Not New QuariVex.frmAddGroupForSymbol().GetGroup(sUser, sPassword, False, sSymbol, sGroup, atSymbols, nNumSymbols) Then Exit Sub
        Dim bGroupAdded, bExists As Boolean
        ' Only the first nNumSymbols entries are members; the array may hold more.
        For Each tMember As tSymbol In atSymbols.Take(nNumSymbols)
            ' Each member is added with the default data source and a final True, where
            ' MoveToGroup passes False.
            goWorld.AddSymbol(tMember.sSymbol, tMember.sCountry, tMember.sExchange, tMember.nSymbolType, tMember.sSymbol, tMember.sSymbol, sGroup, 0, CType(moLaunch, IOTProcessCallback).GetDefaultDataSource(), "", bGroupAdded, bExists, True)
        Next
        ' The new group becomes the selected one before the refresh.
        CType(goWorld, CWorld).SelectedGroup = sGroup
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupBuildETFGroupClick() Implements IVTMDIMain.mnuPopupBuildETFGroupClick
        ' A group of the selected ETF's holdings by their weights: 092's Build ETF Group dialog asks the
        ' analytics service, signed in as the data settings' OmniData user.
        Dim sSymbol As String = SelectedSymbol().sSymbol, sGroup As String = String.Empty
        Dim atSymbols() As tSymbol = Nothing, nNum As Integer
        Using oForm As New QuariVex.frmAddGroupForSymbol
            ' The credentials come from the INI's data section and are empty when unset.
            If Not oForm.GetGroup(goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_DATA, "omniData_Username", ""), goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_DATA, "omniData_Password", ""), True, sSymbol, sGroup, atSymbols, nNum) Then Exit Sub
        End Using
        ' Through AddGroup, so members already in the profile are copied into the group rather
        ' than moved.
        AddGroup(sGroup, atSymbols.Take(nNum))
    End Sub

    Public Sub mnuPopupAddSectorClick() Implements IVTMDIMain.mnuPopupAddSectorClick
        ' A sector is handled as a group: Add Sector and Rename Sector run the group commands.
        mnuPopupAddGroupClick()
    End Sub

    Public Sub mnuPopupRenameSectorClick() Implements IVTMDIMain.mnuPopupRenameSectorClick
        mnuPopupRenameGroupClick()
    End Sub

    Public Sub mnuPopupDeleteSectorClick() Implements IVTMDIMain.mnuPopupDeleteSectorClick
        ' Only the world's selected group counts here, not a selected symbol's group as Rename
        ' uses.
        Dim sGroup As String = CType(goWorld, CWorld).SelectedGroup
        If Len(sGroup) = 0 Then Exit Sub
        ' RemoveGroup and the refresh follow only a Yes.
        If MsgBox(TL("Delete the group %1?", sGroup), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then goWorld.RemoveGroup(sGroup, True) : RefreshFocusList()
    End Sub

    Public Sub mnuPopupAddoptionGroupClick() Implements IVTMDIMain.mnuPopupAddoptionGroupClick
        ' The active chart's symbol's option chain, whose options join the focus list as a group of their own.
        If moActive Is Nothing OrElse moActive.Data Is Nothing Then Exit Sub
        Dim oWindow As IWindowInfo = Nothing
        ' Needs an active chart with data; the chain opens with False and a title like "X Options"
        ' from the active symbol.
        goBrokerManager.GlobalTradePlanManager.ShowOptionChain(CType(moActive.Data.DPObject(moActive.Periodicity, moActive.Compression), COTDPBase), False, TL("%1 Options", moActive.Symbol.sSymbol), moActive.Symbol.sName, oWindow)
    End Sub

    Public Sub mnuPopupAddToWatchListClick() Implements IVTMDIMain.mnuPopupAddToWatchListClick
        ' The selected symbol joins the watch list (a watch-list alert).
        Dim tSymbol As tSymbol = SelectedSymbol()
        If Len(tSymbol.sSymbol) = 0 Then Exit Sub
        AlertMgr().AddWatchListItem(tSymbol)
    End Sub

    Public Sub mnuPopupRenameGroupClick() Implements IVTMDIMain.mnuPopupRenameGroupClick
        Dim sGroup As String = CType(goWorld, CWorld).SelectedGroup
        ' Falls back on the selected symbol's group when no group is selected.
        If Len(sGroup) = 0 Then sGroup = SelectedSymbol().sGroup
        If Len(sGroup) = 0 Then Exit Sub
        Dim sNew As String = InputBox(TL("New name of the group %1:", sGroup), TL("Rename Group"), sGroup)
        ' A blank or unchanged name cancels.
        If Len(Trim(sNew)) = 0 OrElse sNew = sGroup Then Exit Sub
        ' One UPDATE renames the group in every FocusList row; the names go in as parameters, so
        ' quotes in them need no escaping.
        Dim oQuery As DAO.QueryDef = goGlobals.gdbProfile.CreateQueryDef("", "UPDATE [FocusList] SET [NVIndustry] = [parNew] WHERE [NVIndustry] = [parOld]")
        oQuery.Parameters("parNew").Value = sNew
        oQuery.Parameters("parOld").Value = sGroup
        oQuery.Execute()
        ' The renamed group stays selected.
        CType(goWorld, CWorld).SelectedGroup = sNew
        RefreshFocusList()
    End Sub

    Public Sub mnuPopupShowDataSourceClick() Implements IVTMDIMain.mnuPopupShowDataSourceClick
        Dim tSymbol As tSymbol = SelectedSymbol()
        If Len(tSymbol.sSymbol) = 0 Then Exit Sub
        Dim sSource As String = "", sPath As String = ""
        ' Shows the source and path as the world stores them for the symbol.
        CType(goWorld, CWorld).GetDataSource(tSymbol.sSymbol, sSource, sPath)
        MsgBox(TL("%1: data source %2 %3", tSymbol.sSymbol, sSource, sPath), MsgBoxStyle.Information)
    End Sub

    Public Sub mnuPopupViewOptionChainClick() Implements IVTMDIMain.mnuPopupViewOptionChainClick
        If moActive Is Nothing OrElse moActive.Data Is Nothing Then Exit Sub
        Dim oWindow As IWindowInfo = Nothing
        ' Opened with True and the selected group's name, which may be empty.
        goBrokerManager.GlobalTradePlanManager.ShowOptionChain(CType(moActive.Data.DPObject(moActive.Periodicity, moActive.Compression), COTDPBase), True, CType(goWorld, CWorld).SelectedGroup, moActive.Symbol.sName, oWindow)
    End Sub

    Public Sub mnuPopupTradeBasketClick() Implements IVTMDIMain.mnuPopupTradeBasketClick
        ' The selected group's symbols traded together (the trade plans' basket window).
        Dim sGroup As String = SelectedGroup()
        If Len(sGroup) = 0 Then Exit Sub
        ' Members are matched by group name without regard to case; the five parallel arrays hold
        ' the same symbol at each index.
        Dim atSymbols() As tSymbol = AllSymbols().Where(Function(t) String.Compare(t.sGroup, sGroup, True) = 0).ToArray()
        goBrokerManager.GlobalTradePlanManager.DisplayBasketUI(sGroup, atSymbols.Select(Function(t) t.sSymbol).ToArray(), atSymbols.Select(Function(t) t.sCountry).ToArray(), atSymbols.Select(Function(t) t.sExchange).ToArray(), atSymbols.Select(Function(t) t.nSymbolType).ToArray(), atSymbols.Select(Function(t) t.sName).ToArray())
    End Sub

    Public Sub mnuPopupCloseBasketPositionsClick() Implements IVTMDIMain.mnuPopupCloseBasketPositionsClick
        Dim sGroup As String = SelectedGroup()
        ' Needs a group; the default broker's default account names the account whose basket
        ' closes.
        If Len(sGroup) > 0 Then goBrokerManager.TradePlanManager.CloseBasket(False, sGroup, goBrokerManager.DefaultBroker.DefaultAccount.AccountName)
    End Sub

    Public Sub mnuPopupFindSymbolClick() Implements IVTMDIMain.mnuPopupFindSymbolClick
        Dim sSymbol As String = InputBox(TL("Symbol:"), TL("Find Symbol"))
        If Len(Trim(sSymbol)) = 0 Then Exit Sub
        ' The message shows only when the list reports no match.
        If Not SelectInFocusList(sSymbol) Then MsgBox(TL("%1 is not in the list.", sSymbol), MsgBoxStyle.Information)
    End Sub

    Public Sub mnuRemoveGroupOrSymbolClick() Implements IVTMDIMain.mnuRemoveGroupOrSymbolClick
        ' A selected group takes the group-delete path with its confirmation; otherwise the
        ' selected symbol is removed without asking.
        If goWorld.IsGroupSelected() Then
            mnuPopupDeleteSectorClick()
        Else
            Dim tSymbol As tSymbol = SelectedSymbol()
            If Len(tSymbol.sSymbol) = 0 Then Exit Sub
            goWorld.RemoveSymbol(tSymbol.sSymbol, tSymbol.sCountry, tSymbol.sExchange, tSymbol.nSymbolType, tSymbol.sGroup, True)
            RefreshFocusList()
        End If
    End Sub

    Private Sub PopupChartBook()
        Dim oPopup As IVTMDIMainUIPopup = CType(moUI, IVTMDIMainUIPopup)
        ' Rename, Delete and Copy Layout are enabled only when the current page has a folder on
        ' disk.
        Dim bPage As Boolean = Directory.Exists(CSignalWatch.PageFolder(goProfile.ChartBookPage))
        oPopup.mnuPopupChartBookRenameEnabled = bPage
        oPopup.mnuPopupChartBookDeleteEnabled = bPage
        oPopup.mnuPopupChartBookCopyLayoutEnabled = bPage
        oPopup.PopupChartBookMenu()
    End Sub

    Public Sub mnuPopupChartBookAddClick() Implements IVTMDIMain.mnuPopupChartBookAddClick
        ' Needs an active chart; that chart's own timeframe, not the main one, is added to the
        ' current page.
        If moActive Is Nothing Then Exit Sub
        Dim sPage As String = CurrentPage()
        CType(moLaunch.moSignalWatch, IOTSignalWatch).AddChart(sPage, moActive.Symbol.sSymbol, moActive.Periodicity, moActive.Compression, 0, 0, 0)
    End Sub

    Public Sub mnuPopupChartBookDeleteClick() Implements IVTMDIMain.mnuPopupChartBookDeleteClick
        ' The page goes; the book's first page left (none: a new one when next needed) is current.
        Dim sPage As String = CurrentPage()
        ' CurrentPage has made the page if it was missing, so the question names a real page.
        If MsgBox(TL("Delete the page %1?", sPage), MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        CType(moLaunch.moSignalWatch, IOTSignalWatch).DeletePage(sPage)
        ' The next current page is the first remaining page folder by name, so with B and A left
        ' it is A; with none it is empty, and CurrentPage later makes a first page again.
        goProfile.ChartBookPage = If(Directory.GetDirectories(CSignalWatch.PageFolder("")).Select(Function(s) IO.Path.GetFileName(s)).OrderBy(Function(s) s).FirstOrDefault(), "")
    End Sub

    Public Sub mnuPopupChartBookNewPageClick() Implements IVTMDIMain.mnuPopupChartBookNewPageClick
        Dim sPage As String = InputBox(TL("Page:"), TL("New Page"))
        If Len(Trim(sPage)) = 0 Then Exit Sub
        ' The page becomes current only when CreatePage succeeds.
        If CType(moLaunch.moSignalWatch, IOTSignalWatch).CreatePage(sPage) Then goProfile.ChartBookPage = sPage
    End Sub

    Public Sub mnuPopupChartBookCopyLayoutClick() Implements IVTMDIMain.mnuPopupChartBookCopyLayoutClick
        ' A new page (layout) named by the user, with the current page's charts, becomes current.
        Dim sPage As String = CurrentPage()
        ' The default name is the current page's name with a translated "Copy" added.
        Dim sNew As String = InputBox(TL("Name of the new layout:"), TL("Copy to New Layout"), TL("%1 Copy", sPage))
        ' A blank name or a page CreatePage refuses ends here, before anything is copied.
        If Len(Trim(sNew)) = 0 OrElse Not CType(moLaunch.moSignalWatch, IOTSignalWatch).CreatePage(sNew) Then Exit Sub
        ' Every file of the current page's folder is copied under the same name into the new
        ' page's folder.
        For Each sFile As String In Directory.GetFiles(CSignalWatch.PageFolder(sPage))
            File.Copy(sFile, IO.Path.Combine(CSignalWatch.PageFolder(sNew), IO.Path.GetFileName(sFile)))
        Next
        goProfile.ChartBookPage = sNew
    End Sub

    Public Sub mnuPopupChartBookRenameClick() Implements IVTMDIMain.mnuPopupChartBookRenameClick
        Dim sPage As String = CurrentPage()
        Dim sNew As String = InputBox(TL("New name of the page %1:", sPage), TL("Rename Page"), sPage)
        If Len(Trim(sNew)) = 0 OrElse sNew = sPage Then Exit Sub
        ' The page's folder is moved to the new name, then the profile points at it.
        IO.Directory.Move(CSignalWatch.PageFolder(sPage), CSignalWatch.PageFolder(sNew))
        goProfile.ChartBookPage = sNew
    End Sub

    Public Sub mnuPopupChartBookPrintClick() Implements IVTMDIMain.mnuPopupChartBookPrintClick
        ' The page's charts are printed, one a sheet.
        Dim oDocument As New Drawing.Printing.PrintDocument
        ' The windows are a snapshot; the handler's closure shares nPage with this method.
        Dim colWindows As List(Of CChartWindow) = mcolWindows.Values.ToList()
        Dim nPage As Integer
        ' The print engine raises PrintPage once per sheet; each call draws window nPage into the
        ' margins and moves on to the next.
        AddHandler oDocument.PrintPage, Sub(sender As Object, e As Drawing.Printing.PrintPageEventArgs)
            Dim oForm As Form = CType(colWindows(nPage).Window, Form)
            Using oBitmap As New Drawing.Bitmap(oForm.ClientSize.Width, oForm.ClientSize.Height)
                oForm.DrawToBitmap(oBitmap, New Drawing.Rectangle(0, 0, oBitmap.Width, oBitmap.Height))
                e.Graphics.DrawImage(oBitmap, e.MarginBounds)
            End Using
            nPage += 1
            ' With three windows the calls draw 0, 1 and 2, and after the third nPage is 3, so
            ' HasMorePages is False.
            e.HasMorePages = nPage < colWindows.Count
        End Sub
        ' Nothing is printed when there are no windows.
        If colWindows.Count > 0 Then oDocument.Print()
    End Sub

    Public Sub mnuFileExitClick() Implements IVTMDIMain.mnuFileExitClick
        CloseVT(enumShutdownMethod.enuFileExit)
    End Sub

    Public Sub mnuViewCheckSpeedClick() Implements IVTMDIMain.mnuViewCheckSpeedClick
        ' The charts' drawing speed: every chart drawn ten times, the time per drawing shown.
        Dim dStart As Date = Now
        ' Ten passes over every window.
        For nPass As Integer = 1 To 10
            For Each oWindow As CChartWindow In mcolWindows.Values : oWindow.Render() : Next
        Next
        ' The elapsed time is divided by ten times the window count, at least ten: 600 ms over 3
        ' windows gives 20.0 ms.
        MsgBox(TL("Drawing a chart takes %1 ms.", Format(Now.Subtract(dStart).TotalMilliseconds / (10 * Math.Max(1, mcolWindows.Count)), "0.0")), MsgBoxStyle.Information)
    End Sub

    Public Sub mnuEditDataSettingsClick() Implements IVTMDIMain.mnuEditDataSettingsClick
        Dim sService, sUser, sPassword, sLibrary, sProgID, sFeed, sHost As String
        Dim nTimeout As Short
        ' The current login is read so the dialog opens showing it.
        CType(moLaunch, IOTProcessCallback).GetLoginInfo(sService, sUser, sPassword, sLibrary, sProgID, sFeed, sHost, nTimeout)
        Dim oForm As New CyraLia.frmDataSettings
        ' The batch-download setting is True when the INI has none.
        oForm.Initialize(sService, sUser, sPassword, sFeed, goGlobals.goIni.LoadData(CVTLaunch.INI_SECT_DATA, "RTService_BatchDownload", True))
        If ShowDialogForm(oForm) = DialogResult.OK Then
            ' After OK the data server rereads its feed settings, the strategy runner is set up
            ' again and an end-of-day update starts, in that order.
            VTProcess110.modMain.goDataServer.InitializeDataFeedSettings()
            moLaunch.InitializeStrategyRunner()
            StartEODUpdate()
        End If
        ' Disposed while its owner, the main window, stands (Mono's finalizer otherwise lays out the
        ' disposed main window at the end and fails).
        oForm.Dispose()
    End Sub

    ''' <summary>
    ''' The groups' location is how the world lays the groups out (placed by itself or in so many
    ''' rows or columns, their spacing and radius), as Map Options sets it. Backup keeps it in the
    ''' profile; Restore brings the backup back and Reset the layout of a new installation, and the
    ''' world is laid out again.
    ''' </summary>
    Public Sub mnuEditBackupGroupsLocationClick() Implements IVTMDIMain.mnuEditBackupGroupsLocationClick
        ' Six layout values are written under [GroupsLocation], the placement as its Integer
        ' value.
        With modMain.goUserInterface
            goProfileIni.SaveData("GroupsLocation", "SectorPlacement", CInt(.SectorPlacement))
            goProfileIni.SaveData("GroupsLocation", "SectorMaxRows", .SectorMaxRows)
            goProfileIni.SaveData("GroupsLocation", "SectorMaxCols", .SectorMaxCols)
            goProfileIni.SaveData("GroupsLocation", "MaxRadius", .MaxRadius)
            goProfileIni.SaveData("GroupsLocation", "GroupSpacingX", .GroupSpacingX)
            goProfileIni.SaveData("GroupsLocation", "GroupSpacingY", .GroupSpacingY)
        End With
    End Sub

    Public Sub mnuEditRestoreGroupsLocationClick() Implements IVTMDIMain.mnuEditRestoreGroupsLocationClick
        With modMain.goUserInterface
            ' Each value's default is its current value, so a key never backed up leaves that
            ' value unchanged.
            .SectorPlacement = CType(goProfileIni.LoadData("GroupsLocation", "SectorPlacement", CInt(.SectorPlacement)), enuSectorPlacement)
            .SectorMaxRows = goProfileIni.LoadData("GroupsLocation", "SectorMaxRows", .SectorMaxRows)
            .SectorMaxCols = goProfileIni.LoadData("GroupsLocation", "SectorMaxCols", .SectorMaxCols)
            .MaxRadius = goProfileIni.LoadData("GroupsLocation", "MaxRadius", .MaxRadius)
            .GroupSpacingX = goProfileIni.LoadData("GroupsLocation", "GroupSpacingX", .GroupSpacingX)
            .GroupSpacingY = goProfileIni.LoadData("GroupsLocation", "GroupSpacingY", .GroupSpacingY)
        End With
        ' Saved and laid out through LayOutGroups.
        LayOutGroups()
    End Sub

    Public Sub mnuEditResetGroupsLocationClick() Implements IVTMDIMain.mnuEditResetGroupsLocationClick
        ' A new CWorld with no arguments is made only to read its default layout values.
        Dim oNew As IVTUserInterface = New CWorld(Nothing, Nothing)
        With modMain.goUserInterface
            .SectorPlacement = oNew.SectorPlacement
            .SectorMaxRows = oNew.SectorMaxRows
            .SectorMaxCols = oNew.SectorMaxCols
            .MaxRadius = oNew.MaxRadius
            .GroupSpacingX = oNew.GroupSpacingX
            .GroupSpacingY = oNew.GroupSpacingY
        End With
        LayOutGroups()
    End Sub

    Private Sub LayOutGroups()
        ' The preferences are saved before the world is laid out again.
        modMain.goUserInterface.SaveUserPreferences()
        goWorld.UpdateWorld(True)
    End Sub

    Public Sub mnuEditServerSettingsClick() Implements IVTMDIMain.mnuEditServerSettingsClick
        Dim oForm As New CyraLia.frmServerSettings
        oForm.Initialize()
        ShowDialogForm(oForm)
    End Sub

    Public Sub mnuViewChartsClick() Implements IVTMDIMain.mnuViewChartsClick
        ' The chart windows are shown, or hidden.
        Dim bShow As Boolean = Not moUI.mnuViewChartsChecked
        ' The new state is the opposite of the current check mark; the check and the windows both
        ' follow it.
        moUI.mnuViewChartsChecked = bShow
        ShowCharts(bShow)
    End Sub

    Public Sub mnuViewListClick() Implements IVTMDIMain.mnuViewListClick
        moUI.mnuViewListChecked = Not moUI.mnuViewListChecked
        ' The focus list's visibility follows the check mark.
        CType(moLaunch, IOTProcessCallback).FLVisible = moUI.mnuViewListChecked
        RefreshFocusList()
    End Sub

    Public Sub mnuViewList2Click() Implements IVTMDIMain.mnuViewList2Click
        ' The second list: the selected group's symbols.
        moUI.mnuViewList2Checked = Not moUI.mnuViewList2Checked
        ' Only the check mark flips; the refresh shows or hides the second list.
        RefreshFocusList()
    End Sub

    Public Sub mnuEditMapOptionsClick() Implements IVTMDIMain.mnuEditMapOptionsClick
        ShowDialogForm(New CyraLia.frmEditMapProperties)
        ' The world is updated whatever the dialog's result.
        goWorld.UpdateWorld(True)
    End Sub

    Public Sub mnuEditChartOptionsClick() Implements IVTMDIMain.mnuEditChartOptionsClick
        ' The active chart's template (else the default one) in the chart options; the charts take it.
        Dim oMgr As CyraLia.CChartTemplateMgr = moLaunch.moChartTemplateMgr
        ' The active chart's template, else the manager's default template.
        Dim oTemplate As CyraLia.CChartTemplate = If(moActive Is Nothing, oMgr.GetTemplate(oMgr.GetDefaultTemplate(), False), moActive.Chart.Template)
        ' Edited in the default category under the current mode; the chart controls are set up
        ' again afterwards.
        oMgr.EditTemplate(oTemplate, AppPath & "VelmeVik.otd", CyraLia.CChartTemplateMgr.enuTemplateCategory.enuDefault, goGlobals.Mode)
        CType(moLaunch, IOTProcessCallback).SetupChartControls()
    End Sub

    Public Sub mnuEditNewLeadingIndicatorClick() Implements IVTMDIMain.mnuEditNewLeadingIndicatorClick
        ' A leading indicator is an easy-setup column of the focus list: a new one is made in the setups' editor.
        goEasySetupManager.Edit()
        RefreshFocusList()
    End Sub

    Public Sub mnuEditLeadingIndicatorClick() Implements IVTMDIMain.mnuEditLeadingIndicatorClick
        goEasySetupManager.Edit()
        RefreshFocusList()
    End Sub

    Public Sub mnuViewPlaybackFeatureClick() Implements IVTMDIMain.mnuViewPlaybackFeatureClick
        ' While the feature is on, the playback's controls (the world's playback panel, its popup) show.
        moUI.mnuViewPlaybackFeatureChecked = Not moUI.mnuViewPlaybackFeatureChecked
        ' The playback's commands (play, pause, stop, bookmarks), as its panel offers them.
        If moUI.mnuViewPlaybackFeatureChecked Then CType(moUI, IVTMDIMainUIPopup).PopupPlaybackMenu() Else mnuPopupPlaybackStopClick()
    End Sub

    Public Sub mnuViewPatternsFeatureClick() Implements IVTMDIMain.mnuViewPatternsFeatureClick
        ' The check mark flips first; the analysis server, every chart window and the world then
        ' follow its new value.
        moUI.mnuViewPatternsFeatureChecked = Not moUI.mnuViewPatternsFeatureChecked
        ' The analysis finds the charts' patterns (the pattern engine), which the charts draw.
        modMain.goAnalyzeServer.AnalyzePatterns = moUI.mnuViewPatternsFeatureChecked
        For Each oWindow As CChartWindow In mcolWindows.Values
            ' Turning on queues analysis with patterns for each window's symbol and timeframe;
            ' turning off queues nothing and only hides them.
            If moUI.mnuViewPatternsFeatureChecked Then QueueSymbol(oWindow.Symbol, oWindow.Periodicity, oWindow.Compression, enuSymbolCommand.enuSymbolAnalyze Or enuSymbolCommand.enuSymbolRunPatterns)
            oWindow.Chart.ShowPatterns(moUI.mnuViewPatternsFeatureChecked)
            oWindow.Render()
        Next
        goWorld.UpdatePlots()
    End Sub

    ''' <summary>
    ''' Tiles the chart windows in rows, as Tile Horizontal does.
    ''' </summary>
    Public Sub mnuViewResetClick() Implements IVTMDIMain.mnuViewResetClick
        ' The windows go back to their first places and sizes.
        TileCharts(True)
    End Sub

    Public Sub mnuWindowHideShowChartsClick() Implements IVTMDIMain.mnuWindowHideShowChartsClick
        mnuViewChartsClick()
    End Sub

    Public Sub mnuWindowCloseAllChartsClick() Implements IVTMDIMain.mnuWindowCloseAllChartsClick
        CloseAllCharts()
    End Sub

    Public Sub mnuWIndowTileHorizontalClick() Implements IVTMDIMain.mnuWIndowTileHorizontalClick
        TileCharts(True)
    End Sub

    Public Sub mnuWindowTileVerticalClick() Implements IVTMDIMain.mnuWindowTileVerticalClick
        TileCharts(False)
    End Sub

    Public Sub mnuPopupColumnsAboveClick() Implements IVTMDIMain.mnuPopupColumnsAboveClick
        ' Each fixed column item flips its own key in [Columns], so a second click on Above
        ' restores the state before the first.
        ToggleColumn("Above")
    End Sub

    Public Sub mnuPopupColumnsBelowClick() Implements IVTMDIMain.mnuPopupColumnsBelowClick
        ToggleColumn("Below")
    End Sub

    Public Sub mnuPopupColumnsBodyClick() Implements IVTMDIMain.mnuPopupColumnsBodyClick
        ToggleColumn("Body")
    End Sub

    Public Sub mnuPopupColumnsRoofClick() Implements IVTMDIMain.mnuPopupColumnsRoofClick
        ToggleColumn("Roof")
    End Sub

    Public Sub mnuPopupColumnsSignalClick() Implements IVTMDIMain.mnuPopupColumnsSignalClick
        ToggleColumn("Signal")
    End Sub

    Public Sub mnuPopupColumnsPatternClick() Implements IVTMDIMain.mnuPopupColumnsPatternClick
        ToggleColumn("Pattern")
    End Sub

    Public Sub mnuPopupColumnsPatternNameClick() Implements IVTMDIMain.mnuPopupColumnsPatternNameClick
        ToggleColumn("PatternName")
    End Sub

    Public Sub mnuPopupColumnsCompClick() Implements IVTMDIMain.mnuPopupColumnsCompClick
        ToggleColumn("Comp")
    End Sub

    Public Sub mnuPopupColumnsSetupClick() Implements IVTMDIMain.mnuPopupColumnsSetupClick
        ToggleColumn("Setup")
    End Sub

    Public Sub mnuPopupColumnsPositionClick() Implements IVTMDIMain.mnuPopupColumnsPositionClick
        ToggleColumn("Position")
    End Sub

    Public Sub mnuPopupColumnsIndicatorClick() Implements IVTMDIMain.mnuPopupColumnsIndicatorClick
        ToggleColumn("Indicator")
    End Sub

    Public Sub mnuPopupColumnsStrategyNameClick() Implements IVTMDIMain.mnuPopupColumnsStrategyNameClick
        ToggleColumn("StrategyName")
    End Sub

    Public Sub mnuPopupColumnsAdvClick() Implements IVTMDIMain.mnuPopupColumnsAdvClick
        ToggleColumn("Adv")
    End Sub

    Public Sub mnuPopupColumnsBarsClick() Implements IVTMDIMain.mnuPopupColumnsBarsClick
        ToggleColumn("Bars")
    End Sub

    Public Sub mnuPopupColumnsBTNTClick() Implements IVTMDIMain.mnuPopupColumnsBTNTClick
        ToggleColumn("BTNT")
    End Sub

    Public Sub mnuPopupColumnsBTNLClick() Implements IVTMDIMain.mnuPopupColumnsBTNLClick
        ToggleColumn("BTNL")
    End Sub

    Public Sub mnuPopupColumnsBTNSClick() Implements IVTMDIMain.mnuPopupColumnsBTNSClick
        ToggleColumn("BTNS")
    End Sub

    Public Sub mnuPopupColumnsBTHRClick() Implements IVTMDIMain.mnuPopupColumnsBTHRClick
        ToggleColumn("BTHR")
    End Sub

    Public Sub mnuPopupColumnsBTAPRClick() Implements IVTMDIMain.mnuPopupColumnsBTAPRClick
        ToggleColumn("BTAPR")
    End Sub

    Public Sub mnuPopupColumnsBTProfClick() Implements IVTMDIMain.mnuPopupColumnsBTProfClick
        ToggleColumn("BTProf")
    End Sub

    Public Sub mnuPopupColumnsFTNTClick() Implements IVTMDIMain.mnuPopupColumnsFTNTClick
        ToggleColumn("FTNT")
    End Sub

    Public Sub mnuPopupColumnsFTNLClick() Implements IVTMDIMain.mnuPopupColumnsFTNLClick
        ToggleColumn("FTNL")
    End Sub

    Public Sub mnuPopupColumnsFTNSClick() Implements IVTMDIMain.mnuPopupColumnsFTNSClick
        ToggleColumn("FTNS")
    End Sub

    Public Sub mnuPopupColumnsFTHRClick() Implements IVTMDIMain.mnuPopupColumnsFTHRClick
        ToggleColumn("FTHR")
    End Sub

    Public Sub mnuPopupColumnsFTAPRClick() Implements IVTMDIMain.mnuPopupColumnsFTAPRClick
        ToggleColumn("FTAPR")
    End Sub

    Public Sub mnuPopupColumnsFTProfClick() Implements IVTMDIMain.mnuPopupColumnsFTProfClick
        ToggleColumn("FTProf")
    End Sub

    Public Sub mnuPopupColumnsCloseClick() Implements IVTMDIMain.mnuPopupColumnsCloseClick
        ToggleColumn("Close")
    End Sub

    Public Sub mnuPopupColumnsHighClick() Implements IVTMDIMain.mnuPopupColumnsHighClick
        ToggleColumn("High")
    End Sub

    Public Sub mnuPopupColumnsLowClick() Implements IVTMDIMain.mnuPopupColumnsLowClick
        ToggleColumn("Low")
    End Sub

    Public Sub mnuPopupColumnsOpenClick() Implements IVTMDIMain.mnuPopupColumnsOpenClick
        ToggleColumn("Open")
    End Sub

    Public Sub mnuPopupColumnsVolumeClick() Implements IVTMDIMain.mnuPopupColumnsVolumeClick
        ToggleColumn("Volume")
    End Sub

    Public Sub mnuPopupColumnsATRClick() Implements IVTMDIMain.mnuPopupColumnsATRClick
        ToggleColumn("ATR")
    End Sub

    Public Sub mnuPopupColumnsExchangeClick() Implements IVTMDIMain.mnuPopupColumnsExchangeClick
        ToggleColumn("Exchange")
    End Sub

    Public Sub mnuPopupColumnsNameClick() Implements IVTMDIMain.mnuPopupColumnsNameClick
        ToggleColumn("Name")
    End Sub

    Public Sub mnuPopupColumnsDaysToEarningsClick() Implements IVTMDIMain.mnuPopupColumnsDaysToEarningsClick
        ToggleColumn("DaysToEarnings")
    End Sub

    Public Sub mnuPopupColumnsEarningsDateClick() Implements IVTMDIMain.mnuPopupColumnsEarningsDateClick
        ToggleColumn("EarningsDate")
    End Sub

    Public Sub mnuPopupColumnsConsensusEstimateClick() Implements IVTMDIMain.mnuPopupColumnsConsensusEstimateClick
        ToggleColumn("ConsensusEstimate")
    End Sub

    Public Sub mnuPopupColumnsAskClick() Implements IVTMDIMain.mnuPopupColumnsAskClick
        ToggleColumn("Ask")
    End Sub

    Public Sub mnuPopupColumnsBidClick() Implements IVTMDIMain.mnuPopupColumnsBidClick
        ToggleColumn("Bid")
    End Sub

    Public Sub mnuPopupColumnsLastPriceClick() Implements IVTMDIMain.mnuPopupColumnsLastPriceClick
        ToggleColumn("LastPrice")
    End Sub

    Public Sub mnuPopupColumnsNetClick() Implements IVTMDIMain.mnuPopupColumnsNetClick
        ToggleColumn("Net")
    End Sub

    Public Sub mnuPopupColumnsNetPctClick() Implements IVTMDIMain.mnuPopupColumnsNetPctClick
        ToggleColumn("NetPct")
    End Sub

    Public Sub mnuPopupColumns52HighClick() Implements IVTMDIMain.mnuPopupColumns52HighClick
        ToggleColumn("52High")
    End Sub

    Public Sub mnuPopupColumns52LowClick() Implements IVTMDIMain.mnuPopupColumns52LowClick
        ToggleColumn("52Low")
    End Sub

    Public Sub mnuPopupColumnsAskSizeClick() Implements IVTMDIMain.mnuPopupColumnsAskSizeClick
        ToggleColumn("AskSize")
    End Sub

    Public Sub mnuPopupColumnsBidSizeClick() Implements IVTMDIMain.mnuPopupColumnsBidSizeClick
        ToggleColumn("BidSize")
    End Sub

    Public Sub mnuPopupColumnsPrevCloseClick() Implements IVTMDIMain.mnuPopupColumnsPrevCloseClick
        ToggleColumn("PrevClose")
    End Sub

    Public Sub mnuPopupColumnsSTSClick() Implements IVTMDIMain.mnuPopupColumnsSTSClick
        ToggleColumn("STS")
    End Sub

    Public Sub mnuPopupColumnsRemoveClick() Implements IVTMDIMain.mnuPopupColumnsRemoveClick
        ' Remove flips the column whose header was clicked last, which hides it when shown; an
        ' empty name is ignored.
        ToggleColumn(mcolFocusListColumnClicked)
    End Sub

    Public Sub mnuPopupColumnsLTime1Click(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsLTime1Click
        ' L columns are keyed by "L" and the caption, so caption D gives "LD"; all seven L items
        ' build the key the same way.
        ToggleColumn("L" & sCaption)
    End Sub

    Public Sub mnuPopupColumnsLTime2Click(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsLTime2Click
        ToggleColumn("L" & sCaption)
    End Sub

    Public Sub mnuPopupColumnsLTime3Click(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsLTime3Click
        ToggleColumn("L" & sCaption)
    End Sub

    Public Sub mnuPopupColumnsLTime4Click(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsLTime4Click
        ToggleColumn("L" & sCaption)
    End Sub

    Public Sub mnuPopupColumnsLTime5Click(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsLTime5Click
        ToggleColumn("L" & sCaption)
    End Sub

    Public Sub mnuPopupColumnsLTime6Click(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsLTime6Click
        ToggleColumn("L" & sCaption)
    End Sub

    Public Sub mnuPopupColumnsLTime7Click(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsLTime7Click
        ToggleColumn("L" & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime1SigClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime1SigClick
        ' Sig, PD, Pat, PName and Str columns put the prefix and a space before the caption, so
        ' caption D gives "Sig D".
        ToggleColumn("Sig " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime2SigClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime2SigClick
        ToggleColumn("Sig " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime3SigClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime3SigClick
        ToggleColumn("Sig " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime4SigClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime4SigClick
        ToggleColumn("Sig " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime5SigClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime5SigClick
        ToggleColumn("Sig " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime6SigClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime6SigClick
        ToggleColumn("Sig " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime7SigClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime7SigClick
        ToggleColumn("Sig " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime1PDClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime1PDClick
        ToggleColumn("PD " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime2PDClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime2PDClick
        ToggleColumn("PD " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime3PDClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime3PDClick
        ToggleColumn("PD " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime4PDClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime4PDClick
        ToggleColumn("PD " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime5PDClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime5PDClick
        ToggleColumn("PD " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime6PDClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime6PDClick
        ToggleColumn("PD " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime7PDClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime7PDClick
        ToggleColumn("PD " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime1PatClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime1PatClick
        ToggleColumn("Pat " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime2PatClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime2PatClick
        ToggleColumn("Pat " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime3PatClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime3PatClick
        ToggleColumn("Pat " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime4PatClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime4PatClick
        ToggleColumn("Pat " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime5PatClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime5PatClick
        ToggleColumn("Pat " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime6PatClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime6PatClick
        ToggleColumn("Pat " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime1PNameClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime1PNameClick
        ToggleColumn("PName " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime2PNameClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime2PNameClick
        ToggleColumn("PName " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime3PNameClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime3PNameClick
        ToggleColumn("PName " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime4PNameClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime4PNameClick
        ToggleColumn("PName " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime5PNameClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime5PNameClick
        ToggleColumn("PName " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime6PNameClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime6PNameClick
        ToggleColumn("PName " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime7PNameClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime7PNameClick
        ToggleColumn("PName " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime1StrClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime1StrClick
        ToggleColumn("Str " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime2StrClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime2StrClick
        ToggleColumn("Str " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime3StrClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime3StrClick
        ToggleColumn("Str " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime4StrClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime4StrClick
        ToggleColumn("Str " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime5StrClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime5StrClick
        ToggleColumn("Str " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime6StrClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime6StrClick
        ToggleColumn("Str " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime7StrClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime7StrClick
        ToggleColumn("Str " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsSTime7PatClick(ByVal sCaption As String) Implements IVTMDIMain.mnuPopupColumnsSTime7PatClick
        ' Builds the same "Pat " key as the other six Pat items.
        ToggleColumn("Pat " & sCaption)
    End Sub

    Public Sub mnuPopupColumnsEditWidthClick() Implements IVTMDIMain.mnuPopupColumnsEditWidthClick
        ' The width defaults to "80" and is stored as typed under [ColumnWidths], keyed by the
        ' column clicked last.
        Dim sWidth As String = InputBox(TL("Width of the column %1:", mcolFocusListColumnClicked), TL("Column Width"), goProfileIni.LoadData("ColumnWidths", mcolFocusListColumnClicked, "80"))
        ' Non-numeric input, including a cancel, changes nothing.
        If IsNumeric(sWidth) Then goProfileIni.SaveData("ColumnWidths", mcolFocusListColumnClicked, sWidth) : RefreshFocusList()
    End Sub

    Public Sub mnuHelpGXTraderQuickStartClick() Implements IVTMDIMain.mnuHelpGXTraderQuickStartClick
        mnuHelpTutorialsClick()
    End Sub

    Public Sub mnuPopupColumnsOVSignalClick() Implements IVTMDIMain.mnuPopupColumnsOVSignalClick
        ' The OV columns also clear mbOmniVestTried inside ToggleColumn.
        ToggleColumn("OVSignal")
    End Sub

    Public Sub mnuPopupColumnsOVSharesClick() Implements IVTMDIMain.mnuPopupColumnsOVSharesClick
        ToggleColumn("OVShares")
    End Sub

    Public Sub mnuPopupColumnsOVStrategyClick() Implements IVTMDIMain.mnuPopupColumnsOVStrategyClick
        ToggleColumn("OVStrategy")
    End Sub

    Public Sub mnuPopupFLPlotAllFloatingClick() Implements IVTMDIMain.mnuPopupFLPlotAllFloatingClick
        Dim sGroup As String = SelectedGroup()
        ' With no group, every symbol in the profile gets its own floating window; with a group,
        ' only its members, matched without regard to case.
        For Each tSymbol As tSymbol In AllSymbols().Where(Function(t) Len(sGroup) = 0 OrElse String.Compare(t.sGroup, sGroup, True) = 0)
            PlotFloating(tSymbol.sSymbol)
        Next
    End Sub

    Public Sub mnuPopupPositionsPlotPositionAsFloatingChartClick() Implements IVTMDIMain.mnuPopupPositionsPlotPositionAsFloatingChartClick
        Dim oPosition As IPosition = SelectedPosition()
        If Not oPosition Is Nothing Then PlotFloating(oPosition.Symbol)
    End Sub

    Public Sub mnuPopupPositionsPlotAllFloatingChartsClick() Implements IVTMDIMain.mnuPopupPositionsPlotAllFloatingChartsClick
        ' One window per open sub-position of the default broker, whatever its account.
        For Each oPosition As IPosition In goBrokerManager.DefaultBroker.OpenPositionCollection.SubPositions : PlotFloating(oPosition.Symbol) : Next
    End Sub

    Public Sub DrawCommand(ByVal nCmd As enuDrawCommand) Implements IVTMDIMain.DrawCommand
        ' The next clicks on a chart draw this tool (the pointer ends drawing).
        mnDrawCommand = nCmd
        ' The tool is stored in mnDrawCommand and set on every open chart window.
        For Each oWindow As CChartWindow In mcolWindows.Values
            oWindow.SetGraphMode(GraphModeOf(nCmd))
        Next
    End Sub

    Public Sub DrawDynamicTarget(ByVal nMode As enuTargetMode) Implements IVTMDIMain.DrawDynamicTarget
        ' The dynamic profit target of the active chart (long, short, automatic or none).
        mnTargetMode = nMode
        ' Saved as its Integer value under [DynamicTarget] Mode.
        goProfileIni.SaveData("DynamicTarget", "Mode", CInt(nMode))
        ' None selects the pointer, which GraphModeOf maps to no mode; any other mode selects the
        ' target tool.
        DrawCommand(If(nMode = enuTargetMode.enuNone, enuDrawCommand.enuDrawPointer, enuDrawCommand.enuDrawTarget))
    End Sub
#End Region
End Class
