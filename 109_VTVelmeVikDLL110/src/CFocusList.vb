Option Strict Off
Option Explicit On

Imports VTProcess110

''' <summary>
''' The focus list: the profile's symbols in a grid on the main window's panel, a row a symbol,
''' grouped by their group, with the columns the profile shows (its Columns settings: the symbol's
''' name, exchange and the last bar's prices by default). A double click charts the symbol; the
''' right button opens the list's popup menu, or on a heading the columns' menu. The list holds the
''' data server's object of each row's symbol, so that its values follow the data (the feed's ticks,
''' loads and reloads).
''' </summary>
Friend Class CFocusList
    Implements IOTDataNotify

    ''' <summary>The columns the list can show, with the bar field each reads (Nothing: the symbol's own).</summary>
    Private Shared ReadOnly masColumns() As String = {"Name", "Exchange", "Close", "Open", "High", "Low", "Volume", "Net", "NetPct", "PrevClose", "52High", "52Low", "Bars", "LastPrice", "Position", "OVSignal", "OVShares", "OVStrategy", "Comp", "Setup"}
    Private Shared ReadOnly masDefaultColumns() As String = {"Name", "Exchange", "Close", "Net", "NetPct", "Volume"}

    Private ReadOnly moMain As CVTMain
    Private WithEvents moGrid As DataGridView
    ''' <summary>The data server's objects of the listed symbols, by symbol.</summary>
    Private ReadOnly mcolData As New Dictionary(Of String, CRTData)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The symbols whose data changed (told from any thread), drawn anew by the timer.</summary>
    Private ReadOnly mcolChanged As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private WithEvents moTimer As Timer

    Friend Sub New(ByVal oMain As CVTMain)
        moMain = oMain
    End Sub

    Friend Shared Function IsDefaultColumn(ByVal sColumn As String) As Boolean
        Return masDefaultColumns.Contains(sColumn)
    End Function

    ''' <summary>The grid on the main window's panel (made on first use).</summary>
    Private Function Grid() As DataGridView
        If Not moGrid Is Nothing AndAlso Not moGrid.IsDisposed Then Return moGrid
        Dim oPanel As Control = Control.FromHandle(New IntPtr(goMainWindow.Handle))
        If oPanel Is Nothing Then Return Nothing
        moGrid = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                                        .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False, .RowHeadersVisible = False,
                                        .BackgroundColor = Drawing.SystemColors.Window, .Name = "FocusList"}
        oPanel.Controls.Add(moGrid)
        moTimer = New Timer With {.Interval = 250, .Enabled = True}
        Return moGrid
    End Function

    ''' <summary>The list shows the profile's symbols anew (only when the View menu shows it).</summary>
    Friend Sub Refresh()
        Dim oGrid As DataGridView = Grid()
        If oGrid Is Nothing Then Exit Sub
        oGrid.Visible = CType(moMain.Launch, IOTProcessCallback).FLVisible
        If Not oGrid.Visible Then Exit Sub
        Dim colColumns As List(Of String) = masColumns.Where(Function(s) goProfileIni.LoadData("Columns", s, IsDefaultColumn(s))).ToList()
        ' The analyses work out the easy setups' squares only while the list shows them.
        goGlobals.SetupColumnPresent = colColumns.Contains("Setup")
        oGrid.Columns.Clear()
        oGrid.Rows.Clear()
        oGrid.Columns.Add("Group", TL("Group"))
        oGrid.Columns.Add("Symbol", TL("Symbol"))
        For Each sColumn As String In colColumns
            oGrid.Columns.Add(sColumn, TL(sColumn))
            oGrid.Columns(sColumn).Width = CInt(goProfileIni.LoadData("ColumnWidths", sColumn, "80"))
        Next
        Dim colStrategies As Dictionary(Of String, Dictionary(Of String, Integer)) = StrategyColumns(oGrid)
        ' The values are read anew, the OmniVest account's as the server has it now.
        moMain.ForgetOmniVestAccount()
        Dim sGroup As String = CType(goWorld, CWorld).SelectedGroup
        Dim atSymbols() As tSymbol = Nothing
        goWorld.GetAllSymbols(atSymbols)
        Dim colListed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each tSymbol As tSymbol In atSymbols
            If moMain.UI.mnuViewList2Checked AndAlso Len(sGroup) > 0 AndAlso String.Compare(tSymbol.sGroup, sGroup, True) <> 0 Then Continue For
            Dim aoValues As New List(Of Object) From {tSymbol.sGroup, tSymbol.sSymbol}
            colListed.Add(tSymbol.sSymbol)
            Dim oDP As IOTDP = DailyBars(tSymbol)
            If goGlobals.SetupColumnPresent Then moMain.QueueSymbol(tSymbol, goGlobals.MainPeriodicity, goGlobals.MainCompression, enuSymbolCommand.enuSymbolCalculateEasyColumns)
            For Each sColumn As String In colColumns
                aoValues.Add(Value(sColumn, tSymbol, oDP))
            Next
            For Each colSignals As Dictionary(Of String, Integer) In colStrategies.Values
                aoValues.Add(If(colSignals.ContainsKey(tSymbol.sSymbol), MaskSignalName(colSignals(tSymbol.sSymbol)), String.Empty))
            Next
            oGrid.Rows(oGrid.Rows.Add(aoValues.ToArray())).Tag = tSymbol
        Next
        ' The symbols no longer listed are let go of.
        For Each sSymbol As String In mcolData.Keys.Where(Function(s) Not colListed.Contains(s)).ToList()
            modMain.goDataServer.FreeReference(mcolData(sSymbol), Me)
            mcolData.Remove(sSymbol)
        Next
    End Sub

    ''' <summary>
    ''' A column a strategy of the profile, headed by its name: the symbols' last signals in the main
    ''' timeframe, as the analysis left them in the strategy's focus list table.
    ''' </summary>
    Private Shared Function StrategyColumns(ByVal oGrid As DataGridView) As Dictionary(Of String, Dictionary(Of String, Integer))
        Dim colStrategies As New Dictionary(Of String, Dictionary(Of String, Integer))
        Dim asStrategies() As String = Nothing
        goVote.GetStrategyNames(asStrategies)
        For Each sStrategy As String In If(asStrategies, New String() {})
            oGrid.Columns.Add("Strategy_" & sStrategy, sStrategy)
            colStrategies(sStrategy) = CType(goWorld, CWorld).StrategySignals(sStrategy, goGlobals.MainPeriodicity, goGlobals.MainCompression)
        Next
        Return colStrategies
    End Function

    ''' <summary>
    ''' The symbol's daily bars: the data server's object of the symbol from its data source (as its
    ''' chart takes it), held while the symbol is listed; its missing bars are asked for once.
    ''' </summary>
    Private Function DailyBars(ByVal tSymbol As tSymbol) As IOTDP
        Dim oData As CRTData = Nothing
        If Not mcolData.TryGetValue(tSymbol.sSymbol, oData) Then
            Dim sDataSource As String = String.Empty, sDataPath As String = String.Empty
            CType(goWorld, CWorld).GetDataSource(tSymbol.sSymbol, sDataSource, sDataPath)
            With tSymbol
                oData = modMain.goDataServer.GetReferenceVTEx(.sSymbol, If(Len(.sDisplaySymbol) > 0, .sDisplaySymbol, .sSymbol), .sName, .sCountry, .sExchange, .sGroup, .nSymbolType, sDataSource, sDataPath, True, True, Me, Nothing)
            End With
            If oData Is Nothing Then Return Nothing
            mcolData(tSymbol.sSymbol) = oData
            oData.RequestAllMissingData(False, 0, True, False)
        End If
        Return oData.DPObject(enuPeriodicity.enuPeriodDaily, 1)
    End Function

    ''' <summary>The symbol's data changed: its row is drawn anew at the timer's next tick (any thread may tell).</summary>
    Friend Sub DataChanged(ByVal sSymbol As String)
        SyncLock mcolChanged
            mcolChanged.Add(sSymbol)
        End SyncLock
    End Sub

    ''' <summary>The rows of the symbols whose data changed show their values anew.</summary>
    Private Sub moTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles moTimer.Tick
        Dim asChanged() As String
        SyncLock mcolChanged
            asChanged = mcolChanged.ToArray()
            mcolChanged.Clear()
        End SyncLock
        If asChanged.Length = 0 OrElse moGrid Is Nothing OrElse moGrid.IsDisposed Then Exit Sub
        Dim colStrategies As New Dictionary(Of String, Dictionary(Of String, Integer))
        For Each oRow As DataGridViewRow In moGrid.Rows
            If oRow.Tag Is Nothing OrElse Not asChanged.Contains(CStr(oRow.Cells("Symbol").Value), StringComparer.OrdinalIgnoreCase) Then Continue For
            Dim tSymbol As tSymbol = CType(oRow.Tag, tSymbol)
            Dim oDP As IOTDP = DailyBars(tSymbol)
            For Each oCell As DataGridViewCell In oRow.Cells
                Dim sColumn As String = moGrid.Columns(oCell.ColumnIndex).Name
                If sColumn.StartsWith("Strategy_") Then
                    ' The strategy's signal, as the symbol's analysis left it.
                    Dim sStrategy As String = sColumn.Substring(9)
                    If Not colStrategies.ContainsKey(sStrategy) Then colStrategies(sStrategy) = CType(goWorld, CWorld).StrategySignals(sStrategy, goGlobals.MainPeriodicity, goGlobals.MainCompression)
                    oCell.Value = If(colStrategies(sStrategy).ContainsKey(tSymbol.sSymbol), MaskSignalName(colStrategies(sStrategy)(tSymbol.sSymbol)), String.Empty)
                ElseIf sColumn <> "Group" AndAlso sColumn <> "Symbol" Then
                    oCell.Value = Value(sColumn, tSymbol, oDP)
                End If
            Next
        Next
    End Sub

    Private Sub NotifyTick(ByVal oRTData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick
        DataChanged(oRTData.Symbol)
    End Sub

    Private Sub NotifyBars(ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars
        DataChanged(oRTData.Symbol)
    End Sub

    Private Sub NotifyChange(ByVal oRTData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange
        DataChanged(oRTData.Symbol)
    End Sub

    Private ReadOnly Property Name() As String Implements IOTDataNotify.Name
        Get
            Return "FocusList"
        End Get
    End Property

    Private ReadOnly Property IsChart() As Boolean Implements IOTDataNotify.IsChart
        Get
            Return False
        End Get
    End Property

    ''' <summary>A column's value for the symbol: its own fields, its OmniVest account's, or its last daily bar's.</summary>
    Private Function Value(ByVal sColumn As String, ByVal tSymbol As tSymbol, ByVal oDP As IOTDP) As Object
        Select Case sColumn
            Case "Name" : Return tSymbol.sName
            Case "Exchange" : Return tSymbol.sExchange
            Case "OVSignal", "OVShares", "OVStrategy" : Return moMain.OmniVestValue(sColumn, tSymbol.sSymbol)
            Case "Comp" : Return moMain.LeadingIndicatorValue(tSymbol.sSymbol)
            Case "Setup" : Return moMain.SetupData(tSymbol.sSymbol)
            Case "Position"
                Dim oPosition As IPosition = CVTMain.OpenPosition(tSymbol.sSymbol)
                Return If(oPosition Is Nothing, String.Empty, CObj(oPosition.AggregateQuantity))
        End Select
        If oDP Is Nothing OrElse oDP.NumRec = 0 Then Return String.Empty
        Dim nLast As Integer = oDP.NumRec - 1
        Dim fPrev As Single = If(nLast > 0, oDP.Close(nLast - 1), oDP.Close(nLast))
        Select Case sColumn
            Case "Close", "LastPrice" : Return oDP.Close(nLast)
            Case "Open" : Return oDP.Open(nLast)
            Case "High" : Return oDP.High(nLast)
            Case "Low" : Return oDP.Low(nLast)
            Case "Volume" : Return oDP.Volume(nLast)
            Case "PrevClose" : Return fPrev
            Case "Net" : Return Math.Round(oDP.Close(nLast) - fPrev, 2)
            Case "NetPct" : Return If(fPrev = 0, 0, Math.Round(100 * (oDP.Close(nLast) - fPrev) / fPrev, 2))
            Case "Bars" : Return oDP.NumRec
            Case "52High" : Return Enumerable.Range(Math.Max(0, nLast - 251), Math.Min(252, oDP.NumRec)).Max(Function(n) oDP.High(n))
            Case "52Low" : Return Enumerable.Range(Math.Max(0, nLast - 251), Math.Min(252, oDP.NumRec)).Min(Function(n) oDP.Low(n))
        End Select
        Return String.Empty
    End Function

    ''' <summary>The setup column's cell: a square for each column of the setup, in the colour its rule gave (empty where none did).</summary>
    Private Sub moGrid_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs) Handles moGrid.CellPainting
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse moGrid.Columns(e.ColumnIndex).Name <> "Setup" Then Exit Sub
        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.Border Or DataGridViewPaintParts.SelectionBackground)
        Dim sData As String = If(CStr(e.Value), String.Empty)
        Dim anColors() As Integer = Nothing, abCurrent() As Boolean = Nothing
        Dim nSquares As Integer = goEasySetupManager.ExtractDrawInfo(goGlobals.MainPeriodicity, goGlobals.MainCompression, sData, anColors, abCurrent)
        Dim nSize As Integer = e.CellBounds.Height - 6
        Dim asTips As New List(Of String)
        For nSquare As Integer = 0 To nSquares - 1
            Dim oSquare As New Drawing.Rectangle(e.CellBounds.X + 3 + nSquare * (nSize + 3), e.CellBounds.Y + 3, nSize, nSize)
            If anColors(nSquare) <> -1 Then
                Using oBrush As New Drawing.SolidBrush(Drawing.ColorTranslator.FromWin32(anColors(nSquare)))
                    e.Graphics.FillRectangle(oBrush, oSquare)
                End Using
            End If
            e.Graphics.DrawRectangle(If(abCurrent(nSquare), Drawing.Pens.Black, Drawing.Pens.Gray), oSquare)
            asTips.Add(goEasySetupManager.ExtractTooltipInfo(goGlobals.MainPeriodicity, goGlobals.MainCompression, sData, nSquare))
        Next
        ' The setup's name after its squares; the tip gives each coloured square's timeframe and rule.
        TextRenderer.DrawText(e.Graphics, goEasySetupManager.ExtractTooltipInfo(goGlobals.MainPeriodicity, goGlobals.MainCompression, sData, -1), e.CellStyle.Font, New Drawing.Point(e.CellBounds.X + 3 + nSquares * (nSize + 3), e.CellBounds.Y + 3), If((e.State And DataGridViewElementStates.Selected) <> 0, e.CellStyle.SelectionForeColor, e.CellStyle.ForeColor))
        moGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = String.Join(vbLf, asTips)
        e.Handled = True
    End Sub

    ''' <summary>One column's values anew (the leading indicator's clocks as they arrive).</summary>
    Friend Sub RefreshColumn(ByVal sColumn As String)
        If moGrid Is Nothing OrElse Not moGrid.Columns.Contains(sColumn) Then Exit Sub
        For Each oRow As DataGridViewRow In moGrid.Rows
            Dim tSymbol As tSymbol
            If moMain.ResolveSymbol(CStr(oRow.Cells("Symbol").Value), tSymbol) Then oRow.Cells(sColumn).Value = Value(sColumn, tSymbol, Nothing)
        Next
    End Sub

    ''' <summary>The selected row's symbol, in the row's group (an empty one when none is selected).</summary>
    Friend ReadOnly Property SelectedSymbol() As tSymbol
        Get
            If moGrid Is Nothing OrElse moGrid.CurrentRow Is Nothing Then Return New tSymbol
            Dim tSymbol As tSymbol
            If moMain.ResolveSymbol(CStr(moGrid.CurrentRow.Cells("Symbol").Value), tSymbol) Then tSymbol.sGroup = CStr(moGrid.CurrentRow.Cells("Group").Value)
            Return tSymbol
        End Get
    End Property

    Friend Function SelectSymbol(ByVal sSymbol As String) As Boolean
        Dim oGrid As DataGridView = Grid()
        If oGrid Is Nothing Then Return False
        For Each oRow As DataGridViewRow In oGrid.Rows
            If String.Compare(CStr(oRow.Cells("Symbol").Value), Trim(sSymbol), True) = 0 Then
                oGrid.CurrentCell = oRow.Cells("Symbol")
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub moGrid_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles moGrid.CellDoubleClick
        If e.RowIndex < 0 Then Exit Sub
        CType(moMain, IVTMDIMain).ReplaceChart(CStr(moGrid.Rows(e.RowIndex).Cells("Symbol").Value), True, False)
    End Sub

    ''' <summary>The right button below the list's rows is on the main window's own surface (the chart book's menu).</summary>
    Private Sub moGrid_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles moGrid.MouseUp
        If e.Button = MouseButtons.Right AndAlso moGrid.HitTest(e.X, e.Y).Type = DataGridViewHitTestType.None Then CType(moMain, IVTMDIMain).FormMouseUp(CVTMain.MAIN_WINDOW, enuMouseButtons.enuRightButton, 0, e.X, e.Y)
    End Sub

    ''' <summary>The right button: the columns' menu on a heading, the positions' menu on a held position, the alerts' menu on a symbol with an alert, the list's menu on a row (its group selected).</summary>
    Private Sub moGrid_CellMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs) Handles moGrid.CellMouseClick, moGrid.ColumnHeaderMouseClick
        If e.Button <> MouseButtons.Right Then Exit Sub
        Dim oPopup As IVTMDIMainUIPopup = TryCast(moMain.UI, IVTMDIMainUIPopup)
        If oPopup Is Nothing Then Exit Sub
        If e.RowIndex < 0 Then
            If e.ColumnIndex >= 0 Then moMain.mcolFocusListColumnClicked = moGrid.Columns(e.ColumnIndex).Name
            oPopup.PopupColumnsMenu()
        ElseIf e.ColumnIndex >= 0 AndAlso moGrid.Columns(e.ColumnIndex).Name = "Position" AndAlso Len(CStr(moGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value)) > 0 Then
            moGrid.CurrentCell = moGrid.Rows(e.RowIndex).Cells(e.ColumnIndex)
            oPopup.PopupPositionsMenu()
        Else
            moGrid.CurrentCell = moGrid.Rows(e.RowIndex).Cells(Math.Max(0, e.ColumnIndex))
            CType(goWorld, CWorld).SelectedGroup = If(e.ColumnIndex = 0, CStr(moGrid.Rows(e.RowIndex).Cells("Group").Value), String.Empty)
            ' The leading indicator's column has the leading indicator's popup.
            If e.ColumnIndex >= 0 AndAlso moGrid.Columns(e.ColumnIndex).Name = "Comp" Then
                moMain.PopupLeadingIndicatorMenu()
            ElseIf e.ColumnIndex = 0 OrElse Not moMain.PopupAlerts() Then
                oPopup.PopupFLMenu()
            End If
        End If
    End Sub
End Class
