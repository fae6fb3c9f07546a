' Shows pending orders in a grid with one row per trade, lets the user tick the rows to trade,
' sizes quantities against the account's buying power, and submits the ticked rows to the trade
' plan manager. Initialize builds the DataTable, binds the grid to it through a DataView and
' stores the broker, account and data manager. AddOrders then fills the rows and keeps the trade
' collection that submission and SetDirection look up by key. AddOrders, UpdateLastPrices,
' UseAllBP, ModifyPercentAllocation and column edits in the grid all finish in UpdateBPValue,
' which totals Net over the ticked rows and shows it against AccountValue. Terminate saves the
' grid layout and releases the table and view, so it must be the last call.
Imports System.Runtime.InteropServices
Imports ZenveLor

Friend Class ctlThrottleOrders
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Raised once both submission passes in cmdPlaceOrder_Click have finished.
    ''' </summary>
    Friend Event OnSubmitOrders()
    ''' <summary>
    ''' Raised when the grid selection moves to a row without Shift held, carrying that row's native
    ''' symbol and its key fields.
    ''' </summary>
    Friend Event OnChartSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

    Private WithEvents moGridOrders As CGrid
    Private WithEvents moHScrollBar As HScrollBar
    Private WithEvents moVScrollBar As VScrollBar
    ''' <summary>
    ''' One row per order. Symbol, Country, Exchange and SymbolType form the primary key, so a
    ''' second trade with the same four values cannot be added.
    ''' </summary>
    Friend mdtOrders As DataTable
    ''' <summary>
    ''' Grid row indices from selection, FormatText and FetchCellStyle index into this view, not
    ''' into mdtOrders directly.
    ''' </summary>
    Private mdvOrders As DataView
    ''' <summary>
    ''' Assigned only in AddOrders and keyed by CPrivoTraMethodBase.CreateKey. Submitting and
    ''' SetDirection need AddOrders to have run first.
    ''' </summary>
    Private mcolThrottleTrades As SortedList(Of String, TypeThrottleTrade)
    ''' <summary>
    ''' Scroll positions copied in the Scroll handlers.
    ''' </summary>
    Private mnVScrollValue As Integer
    Private mnHScrollValue As Integer
    Private moDataManager As IDataManager
    Private msBroker As String
    Private msAccount As String
    Private moTradePlan As ITradePlanTemplate

    Public Sub New()
        MyBase.New()

        'This call is Required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub TranslateForm()
        cmdSubmitOrders.Text = TL("&Submit Orders")
    End Sub

    ''' <summary>
    ''' Submits in two passes. The first pass sends every ticked row not marked Enter as one batch.
    ''' The second pass sends each ticked Enter row on its own, with its own trade plan name. Rows
    ''' whose key is not in mcolThrottleTrades are skipped in both passes, and the grid's Qty
    ''' overrides the stored quantity each time.
    ''' </summary>
    Friend Sub cmdPlaceOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdSubmitOrders.Click
        Dim sNativeStackInfo As String = String.Empty
        Dim bButtonState As Boolean
        Dim nRow As Integer
        Dim eSymbolType As enuSymbolType
        Dim oDP As CNSDPBase
        Dim nFactor As Integer
        Dim sNativeSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim sKey As String
        Dim colThrottleTradesToSubmit As SortedList(Of String, TypeThrottleTrade)
        Dim sTradePlan As String

        Try
            'Add trades to the throttle template for submission
            colThrottleTradesToSubmit = New SortedList(Of String, TypeThrottleTrade)

            ' Replaced with a fresh single-entry list for each Enter row in the second pass, so
            ' each call receives exactly one trade.
            Dim colThrottleTradesAdd = New SortedList(Of String, TypeThrottleTrade)
            For nRow = 0 To mdtOrders.Rows.Count - 1
                If mdtOrders.Rows(nRow)("Trade") Then
                    sNativeSymbol = goGlobals.NativeSymbol(mdtOrders.Rows(nRow)("Symbol"))
                    sCountry = mdtOrders.Rows(nRow)("Country")
                    sExchange = mdtOrders.Rows(nRow)("Exchange")
                    eSymbolType = CType(mdtOrders.Rows(nRow)("SymbolType"), enuSymbolType)
                    ' The key must be built the same way AddOrders' source collection was keyed,
                    ' or ContainsKey never matches and the row is silently skipped.
                    sKey = CPrivoTraMethodBase.CreateKey(msBroker, msAccount, sNativeSymbol, sCountry, sExchange, eSymbolType)
                    If mcolThrottleTrades.ContainsKey(sKey) Then
                        Dim oThrottleTrade As TypeThrottleTrade = mcolThrottleTrades.Item(sKey)
                        oThrottleTrade.nQuantity = mdtOrders.Rows(nRow)("Qty")
                        ' add trades to be submitted to add trades collection
                        If mdtOrders.Rows(nRow)("Enter") = False Then
                            colThrottleTradesToSubmit.Add(sKey, oThrottleTrade)
                        End If
                    End If
                End If
            Next nRow

            ' Called even when no row qualifies, in which case an empty collection is passed.
            goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(colThrottleTradesToSubmit, True, String.Empty, False)

            For nRow = 0 To mdtOrders.Rows.Count - 1
                If mdtOrders.Rows(nRow)("Trade") Then
                    sNativeSymbol = goGlobals.NativeSymbol(mdtOrders.Rows(nRow)("Symbol"))
                    sCountry = mdtOrders.Rows(nRow)("Country")
                    sExchange = mdtOrders.Rows(nRow)("Exchange")
                    eSymbolType = CType(mdtOrders.Rows(nRow)("SymbolType"), enuSymbolType)
                    sKey = CPrivoTraMethodBase.CreateKey(msBroker, msAccount, sNativeSymbol, sCountry, sExchange, eSymbolType)

                    If mcolThrottleTrades.ContainsKey(sKey) Then
                        Dim oThrottleTrade As TypeThrottleTrade = mcolThrottleTrades.Item(sKey)
                        oThrottleTrade.nQuantity = mdtOrders.Rows(nRow)("Qty")

                        ' Only forex quantities are scaled, and only in this second pass. With a
                        ' PriceFactor of 1000, a Qty of 2 becomes 2000. A missing data set,
                        ' missing profit data or a factor of 0 or below leaves the quantity as
                        ' typed.
                        If eSymbolType = enuSymbolType.enuSymbolTypeForex Then
                            oDP = moDataManager.GetDP(sNativeSymbol, sCountry, sExchange, eSymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression)
                            If oDP IsNot Nothing Then
                                If oDP.ProfitData IsNot Nothing Then
                                    If oDP.ProfitData.PriceFactor > 0 Then
                                        oThrottleTrade.nQuantity = oThrottleTrade.nQuantity * oDP.ProfitData.PriceFactor
                                    End If
                                End If
                            End If
                        End If
                        'only add those for which entry target has been reached
                        If mdtOrders.Rows(nRow)("Enter") Then
                            colThrottleTradesAdd = New SortedList(Of String, TypeThrottleTrade)
                            sTradePlan = mdtOrders.Rows(nRow)("TradePlan")
                            colThrottleTradesAdd.Add(sKey, oThrottleTrade)
                            goBrokerManager.TradePlanManager.SubmitPrivoTraTrades(colThrottleTradesAdd, False, sTradePlan, True)
                        End If
                    End If
                End If
            Next nRow


            RaiseEvent OnSubmitOrders()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace() + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeStackInfo), True)
        End Try
    End Sub

    ''' <summary>
    ''' Selecting in column index 0 or below does nothing, so ticking the Trade box doesn't chart.
    ''' Shift+select charts the row's whole group through goWorld, otherwise OnChartSymbol is
    ''' raised. Only the first selected row is used.
    ''' </summary>
    Private Sub moGridOrders_SelectionChanged()
        ' Chart the current item

        If tdbOrders.Col <= 0 Then Return
        If tdbOrders.SelectedRows.Count > 0 Then
            Dim nRow As Integer = tdbOrders.SelectedRows(0)
            If nRow < 0 Or nRow >= mdvOrders.Count Then Return
            If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                'chart group
                Dim sGroup As String = mdvOrders.Item(nRow)("Group")
                goWorld.ChartGroup(sGroup)
            Else
                'chart symbol
                Dim sSymbol As String = goGlobals.NativeSymbol(mdvOrders.Item(nRow)("Symbol"))
                Dim sCountry As String = mdvOrders.Item(nRow)("Country")
                Dim sExchange As String = mdvOrders.Item(nRow)("Exchange")
                Dim eSymbolType As enuSymbolType = mdvOrders.Item(nRow)("SymbolType")
                RaiseEvent OnChartSymbol(sSymbol, sCountry, sExchange, eSymbolType)
            End If
        End If
    End Sub

    Private Sub tdbOrders_AfterColUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbOrders.AfterColUpdate
        Dim sNativeStackInfo As String = String.Empty

        Try
            ' Recomputes the buying power total after any cell edit. Only the Trade column is
            ' unlocked, so this mostly follows ticking or unticking.
            UpdateBPValue()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace() + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeStackInfo), True)
        End Try
    End Sub

    ''' <summary>
    ''' Space flips the Trade flag of the first selected row. Unlike a cell edit, this path repaints
    ''' but does not call UpdateBPValue.
    ''' </summary>
    Private Sub tdbOrders_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tdbOrders.KeyPress
        Dim sNativeStackInfo As String = String.Empty
        Dim nRow As Integer
        Dim bSelected As Boolean

        Try
            If e.KeyChar <> Chr(32) Then Return
            If tdbOrders.SelectedRows.Count > 0 Then
                nRow = tdbOrders.SelectedRows(0)
                If nRow < 0 Or nRow >= mdvOrders.Count Then Return
                bSelected = Not CBool(mdvOrders.Item(nRow)("Trade"))
                mdvOrders.Item(nRow)("Trade") = bSelected
                Me.Refresh()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace() + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeStackInfo), True)
        End Try
    End Sub

    Private Sub tdbOrders_HeadClick(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOrders.HeadClick
        Dim sNativeStackInfo As String = String.Empty

        Try
            ' Clearing the selection on a header click keeps a stale row from staying selected,
            ' since sorting is turned off in InitializeGrid.
            moGridOrders.SelectRow(-1)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace() + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeStackInfo), True)
        End Try
    End Sub

    ''' <summary>
    ''' Formats Net as a currency string. Last is rounded to 5 decimals for forex and index rows, so
    ''' 1.234567 shows as 1.23457, and to 2 decimals otherwise, so 101.2371 shows as 101.24. The
    ''' stored values are left unrounded.
    ''' </summary>
    Private Sub tdbOpenOrders_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOrders.FormatText
        Dim sNativeStackInfo As String = String.Empty
        Dim sField As String
        Dim dblValue As Double
        Dim eSymbolType As enuSymbolType

        Try
            'NOTE: we are doing the cell styling and formatting in the grid our selves so sorts don't get messed up
            sField = e.Column.DataField
            ' FormatText can fire for row indices outside the view, such as the add-new row, so
            ' those are ignored before indexing mdvOrders.
            If e.Row < 0 Or e.Row >= mdvOrders.Count Then Return

            If StrComp(sField, "Net", CompareMethod.Text) = 0 Then
                dblValue = mdvOrders.Item(e.Row)(sField)
                e.Value = Format(dblValue, "currency")
            ElseIf StrComp(sField, "Last", CompareMethod.Text) = 0 Then
                eSymbolType = mdvOrders.Item(e.Row)("SymbolType")
                dblValue = mdvOrders.Item(e.Row)(sField)
                If eSymbolType = enuSymbolType.enuSymbolTypeForex Or eSymbolType = enuSymbolType.enuSymbolTypeIndex Then
                    e.Value = Math.Round(dblValue, 5).ToString
                Else
                    e.Value = Math.Round(dblValue, 2).ToString
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace() + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeStackInfo), True)
        End Try
    End Sub

    ''' <summary>
    ''' Colours only the D column: green when it reads Buy in any letter case, red for anything
    ''' else.
    ''' </summary>
    Private Sub tdbOpenOrders_FetchRowStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbOrders.FetchCellStyle
        Dim sNativeStackInfo As String = String.Empty
        Dim sField As String
        Dim bDir As Boolean

        Try
            'NOTE: we are doing the cell styling and formatting in the grid our selves so sorts don't get messed up
            sField = e.Column.DataColumn.DataField
            If e.Row < 0 Or e.Row >= mdvOrders.Count Then Return
            If StrComp(sField, "D", CompareMethod.Text) = 0 Then
                bDir = (StrComp(mdvOrders.Item(e.Row)(sField), "Buy", CompareMethod.Text) = 0)
                If (bDir = True) Then
                    e.CellStyle.ForeColor = Color.Green
                Else
                    e.CellStyle.ForeColor = Color.Red
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace() + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeStackInfo), True)
        End Try
    End Sub

    Private Sub moVScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moVScrollBar.Scroll
        'Capture the scrollbar's value because we won't be able to access it after the dd closes
        Dim sNativeStackInfo As String = String.Empty

        Try
            mnVScrollValue = moVScrollBar.Value
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace() + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeStackInfo), True)
        End Try
    End Sub

    Private Sub moHScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moHScrollBar.Scroll
        'Capture the scrollbar's value because we won't be able to access it after the dd closes
        Dim sNativeStackInfo As String = String.Empty

        Try
            mnHScrollValue = moHScrollBar.Value
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, (ex.StackTrace() + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sNativeStackInfo), True)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: the table must exist before the view wraps it, and the view before
    ''' InitializeGrid binds the grid to it. The scroll bars are taken by position from the grid's
    ''' child controls, with index 0 as vertical and 1 as horizontal.
    ''' </summary>
    Friend Sub Initialize(ByVal oINI As CIni, ByVal sBroker As String, ByVal sAccount As String, ByVal oDataManager As IDataManager)

        InitializeDataTable()
        mdvOrders = New DataView(mdtOrders)
        InitializeGrid(oINI)
        moVScrollBar = CType(tdbOrders.Controls(0), VScrollBar)
        moHScrollBar = CType(tdbOrders.Controls(1), HScrollBar)
        moDataManager = oDataManager
        msBroker = sBroker
        msAccount = sAccount
    End Sub

    Private Sub InitializeDataTable()
        ' Four slots, one for each primary key column.
        Dim aryColumns(3) As DataColumn

        mdtOrders = New DataTable("Orders")

        mdtOrders.Columns.Add("Trade", Type.GetType("System.Boolean"))
        mdtOrders.Columns.Add("D", Type.GetType("System.String"))
        mdtOrders.Columns.Add("Qty", Type.GetType("System.Single"))
        mdtOrders.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtOrders.Columns.Add("Name", Type.GetType("System.String"))
        mdtOrders.Columns.Add("Group", Type.GetType("System.String"))
        mdtOrders.Columns.Add("Last", Type.GetType("System.Double"))
        mdtOrders.Columns.Add("Net", Type.GetType("System.Double"))
        mdtOrders.Columns.Add("Country", Type.GetType("System.String"))
        mdtOrders.Columns.Add("Exchange", Type.GetType("System.String"))
        ' SymbolType is stored as Int16 and cast back to enuSymbolType wherever it is read.
        mdtOrders.Columns.Add("SymbolType", Type.GetType("System.Int16"))
        mdtOrders.Columns.Add("Margin", Type.GetType("System.Double"))
        mdtOrders.Columns.Add("Choke Level", Type.GetType("System.Double"))
        mdtOrders.Columns.Add("Enter", Type.GetType("System.Boolean"))
        mdtOrders.Columns.Add("TradePlan", Type.GetType("System.String"))

        aryColumns(0) = mdtOrders.Columns("Symbol")
        aryColumns(1) = mdtOrders.Columns("Country")
        aryColumns(2) = mdtOrders.Columns("Exchange")
        aryColumns(3) = mdtOrders.Columns("SymbolType")
        mdtOrders.PrimaryKey = aryColumns
    End Sub

    Private Sub InitializeGrid(ByVal oINI As CIni)
        ' Holds 15 widths, matching the 15 columns created in InitializeDataTable.
        Dim anWidthCols() As Integer = New Integer() {38, 25, 55, 60, 225, 125, 55, 55, 10, 10, 10, 10, 40, 0, 0}
        Dim i As Integer
        Dim nStartCol As Integer
        Dim nEndCol As Integer

        ' The saved layout from the INI is loaded before binding, and Terminate writes it back.
        CGrid.InitGrid(tdbOrders)
        CGrid.LoadGrid(oINI, tdbOrders, anWidthCols)
        moGridOrders = New CGrid(tdbOrders, CGrid.enuMultiSelect.enuMultiSelectSimple, False)
        moGridOrders.PageOneRow = True
        AddHandler moGridOrders.SelectionChanged, AddressOf moGridOrders_SelectionChanged

        tdbOrders.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbOrders.AllowColSelect = False
        tdbOrders.FetchRowStyles = True
        tdbOrders.AllowSort = False
        tdbOrders.Splits(0).AllowColMove = False

        ' This NumberFormat value routes display of Last and Net to the FormatText handler.
        tdbOrders.Splits(0).DisplayColumns("Last").DataColumn.NumberFormat = "FormatText Event"
        tdbOrders.Splits(0).DisplayColumns("Net").DataColumn.NumberFormat = "FormatText Event"

        tdbOrders.SetDataBinding(mdvOrders, "", True)
        tdbOrders.Splits(0).DisplayColumns("D").Visible = True
        tdbOrders.Splits(0).DisplayColumns("Name").Visible = False
        tdbOrders.Splits(0).DisplayColumns("Group").Visible = True
        tdbOrders.Splits(0).DisplayColumns("Country").Visible = False
        tdbOrders.Splits(0).DisplayColumns("Exchange").Visible = False
        tdbOrders.Splits(0).DisplayColumns("SymbolType").Visible = False

        tdbOrders.Splits(0).DisplayColumns("Margin").Visible = False

        tdbOrders.Splits(0).DisplayColumns("Choke Level").Visible = False

        ' Without FetchStyle on D, the FetchCellStyle handler is never asked to colour that
        ' column.
        tdbOrders.Splits(0).DisplayColumns("D").FetchStyle = True

        tdbOrders.Splits(0).DisplayColumns("Enter").Visible = False
        tdbOrders.Splits(0).DisplayColumns("TradePlan").Visible = False

        nStartCol = 0
        nEndCol = tdbOrders.Splits(0).DisplayColumns.Count - 1
        ' Locks every column except the one captioned Trade, so Qty and the other values change
        ' only through code.
        For i = nStartCol To nEndCol
            tdbOrders.Splits(0).DisplayColumns(i).Locked = (tdbOrders.Splits(0).DisplayColumns(i).DataColumn.Caption <> "Trade")
        Next i

    End Sub

    ''' <summary>
    ''' The Static variable keeps the Name column's width between calls. Compacting stores the width
    ''' and expanding restores it. Until the first compact call the stored width is 0, so expanding
    ''' first sets a width of 0.
    ''' </summary>
    Public Sub CompactDisplay(ByVal bCompact As Boolean)
        Static mnOrdersShowNameWidth As Integer

        lblBP.Visible = Not bCompact
        lblBPRequired.Visible = Not bCompact
        lblAccount.Visible = Not bCompact
        lblAccountSource.Visible = Not bCompact

        'company name
        tdbOrders.Splits(0).DisplayColumns("Name").Visible = Not bCompact
        If bCompact = True Then
            mnOrdersShowNameWidth = tdbOrders.Splits(0).DisplayColumns("Name").Width
        Else
            tdbOrders.Splits(0).DisplayColumns("Name").Width = mnOrdersShowNameWidth
        End If
    End Sub

    ''' <summary>
    ''' mdtOrders and mdvOrders are Nothing afterwards, so any later call that reads them fails.
    ''' </summary>
    Friend Sub Terminate(ByVal oINI As CIni)

        CGrid.SaveGrid(oINI, tdbOrders)

        mdtOrders.Dispose()
        mdvOrders.Dispose()
        mdtOrders = Nothing
        mdvOrders = Nothing

        moGridOrders = Nothing
    End Sub

    ''' <summary>
    ''' Sets the long/short flag on every stored trade. Changing entries while enumerating the live
    ''' Keys would invalidate the enumerator, so the loop runs over a copy of the list. Each entry
    ''' is read, changed and written back under the same key.
    ''' </summary>
    Public Sub SetDirection(ByVal bLong As Boolean)
        Dim colKeys As SortedList(Of String, TypeThrottleTrade)
        Dim sKey As String
        Dim oThrottleTrade As TypeThrottleTrade

        colKeys = New SortedList(Of String, TypeThrottleTrade)(mcolThrottleTrades)

        For Each sKey In colKeys.Keys
            oThrottleTrade = mcolThrottleTrades(sKey)
            oThrottleTrade.bLong = bLong
            mcolThrottleTrades(sKey) = oThrottleTrade
        Next sKey
    End Sub

    ''' <summary>
    ''' Refreshes Last from the most recent bar for each row. Net is recalculated only for stocks,
    ''' as quantity times price (100 at 25.50 gives 2550), and for options with a positive margin,
    ''' as quantity times margin. Other types keep their Net. Rows with no data or a price of 0 keep
    ''' their old values.
    ''' </summary>
    Friend Sub UpdateLastPrices()
        Dim nRow As Integer
        Dim drRow As DataRow
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim eSymbolType As enuSymbolType
        Dim oDP As CNSDPBase
        Dim dLastPrice As Double
        Dim dValue As Double
        Dim dMargin As Double
        Dim nDate As Integer
        Dim dTime As DateTime
        Dim nQuantity As Integer
        Dim colTrades As SortedList(Of String, TypeThrottleTrade)

        ' The data manager is set only by Initialize, so before that nothing is updated.
        If moDataManager Is Nothing Then Return

        colTrades = goBrokerManager.TradePlanManager.ThrottleTrades

        For nRow = 0 To mdtOrders.Rows.Count - 1
            drRow = mdtOrders.Rows(nRow)
            sSymbol = goGlobals.NativeSymbol(drRow("Symbol"))
            sCountry = drRow("Country")
            sExchange = drRow("Exchange")
            eSymbolType = drRow("SymbolType")
            ' Qty is a Single column, and assigning it to the Integer rounds it to a whole number
            ' before Net is computed.
            nQuantity = drRow("Qty")
            dLastPrice = 0

            oDP = moDataManager.GetDP(sSymbol, sCountry, sExchange, eSymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression)
            If oDP IsNot Nothing Then
                If oDP.NumRec > 0 Then moDataManager.GetLastBarInfo(oDP, True, nDate, dTime, dLastPrice)
            End If
            oDP = Nothing

            If dLastPrice > 0 Then
                If eSymbolType = enuSymbolType.enuSymbolTypeForex Or eSymbolType = enuSymbolType.enuSymbolTypeIndex Then
                    mdtOrders.Rows(nRow)("Last") = Math.Round(dLastPrice, 5).ToString
                Else
                    mdtOrders.Rows(nRow)("Last") = Math.Round(dLastPrice, 2).ToString
                End If
                If eSymbolType = enuSymbolType.enuSymbolTypeStock Then
                    mdtOrders.Rows(nRow)("Net") = Math.Abs(nQuantity * dLastPrice)
                ElseIf eSymbolType = enuSymbolType.enuSymbolTypeOption Then
                    dMargin = drRow("Margin")
                    If dMargin > 0 Then mdtOrders.Rows(nRow)("Net") = Math.Abs(nQuantity * dMargin)
                End If
            End If
        Next nRow

        UpdateBPValue()
    End Sub

    ''' <summary>
    ''' Adds one ticked row per trade. Direction depends on both the trade's long flag and bEnter: a
    ''' long entry or a short exit is a Buy, and a short entry or a long exit is a Sell. Qty is
    ''' stored as an absolute value.
    ''' </summary>
    Friend Sub AddOrders(ByVal colTrades As SortedList(Of String, TypeThrottleTrade), ByVal bEnter As Boolean)
        Dim oTrade As TypeThrottleTrade
        Dim drRow As DataRow
        Dim bLong As Boolean

        If colTrades Is Nothing Then Return

        For Each oTrade In colTrades.Values
            drRow = mdtOrders.NewRow
            drRow("Trade") = True
            If oTrade.bLong Then
                bLong = bEnter
            Else
                bLong = Not bEnter
            End If
            drRow("D") = CStr(IIf(bLong, "Buy", "Sell"))
            drRow("Qty") = Math.Abs(oTrade.nQuantity)
            drRow("Symbol") = goGlobals.DisplaySymbol(oTrade.oSymbol.sSymbol)
            drRow("Group") = oTrade.oSymbol.sGroup
            drRow("Name") = oTrade.oSymbol.sName
            drRow("Last") = oTrade.dLastPrice
            drRow("Net") = oTrade.dFundsNeeded
            drRow("Country") = oTrade.oSymbol.sCountry
            drRow("Exchange") = oTrade.oSymbol.sExchange
            drRow("SymbolType") = oTrade.oSymbol.nSymbolType
            drRow("Margin") = oTrade.dMargin
            drRow("Enter") = bEnter
            drRow("TradePlan") = oTrade.sTradePlan
            ' Throws if a row with the same Symbol, Country, Exchange and SymbolType is already in
            ' the table, because of the primary key.
            mdtOrders.Rows.Add(drRow)
        Next oTrade

        ' Only the latest collection is kept. Rows from earlier calls whose keys are not in it are
        ' skipped when orders are submitted.
        mcolThrottleTrades = colTrades

        UpdateBPValue()
    End Sub

    ''' <summary>
    ''' Returns 0 whenever the broker client, its account collection or the account is missing.
    ''' Otherwise it returns buying power plus the absolute long and short position values. For
    ''' example, a BP of 50,000, longs of 30,000 and shorts of -20,000 give 100,000.
    ''' </summary>
    Private Function AccountValue() As Double
        Dim oClient As IBrokerClient
        Dim oAcct As IAccount

        If goBrokerManager Is Nothing Then Return 0
        If goBrokerManager.BrokerClients Is Nothing Then Return 0
        If goBrokerManager.BrokerClients.ContainsClient(msBroker) = False Then Return 0

        oClient = goBrokerManager.BrokerClients.Client(msBroker)
        If oClient Is Nothing Then Return 0
        If oClient.AccountCollection Is Nothing Then Return 0
        If oClient.AccountCollection.ContainsAccount(msAccount) = False Then Return 0

        oAcct = oClient.AccountCollection.Account(msAccount)
        If oAcct Is Nothing Then Return 0

        AccountValue = oAcct.CurrentBP + Math.Abs(oAcct.LongPositionsValue) + Math.Abs(oAcct.ShortPositionsValue)
    End Function

    ''' <summary>
    ''' Sums Net over ticked rows and shows it with its share of the account value. For example,
    ''' 25,000 against 100,000 shows the currency amount with (25%). With an account value of 0 the
    ''' labels keep their previous text, which also avoids dividing by zero.
    ''' </summary>
    Private Sub UpdateBPValue()
        Dim i As Integer
        Dim dBPRequired As Double
        Dim dAcctValue As Double

        dBPRequired = 0
        For i = 0 To mdtOrders.Rows.Count - 1
            If mdtOrders.Rows(i)("Trade") Then dBPRequired += mdtOrders.Rows(i)("Net")
        Next i

        dAcctValue = AccountValue()
        If dAcctValue <= 0 Then Return

        lblBP.Text = "Value: "
        lblBPRequired.Text = TL(Format(dBPRequired, "currency") & " (" & Math.Round(dBPRequired / dAcctValue * 100, 2) & "%)")
        lblAccountSource.Text = TL(msAccount)
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Splits the requested percent evenly across ticked rows and sizes each quantity from it. The
    ''' return value is that whole-number percent per trade, not a share count.
    ''' </summary>
    Friend Function UseAllBP(ByVal fPercentBP As Single, ByVal bTradeInIncrements As Boolean, ByVal nIncrements As Integer, ByVal bAllowOddLots As Boolean) As Single
        Dim dLastPrice As Double
        Dim dValue As Double
        Dim dMargin As Double
        Dim fQty As Single
        Dim fFundsNeeded As Single
        Dim i As Integer
        Dim nQuantity As Integer
        Dim nQuantityTemp As Integer
        Dim dAcctValue As Double
        Dim eSymbolType As enuSymbolType
        Dim dPercentBP As Double

        dAcctValue = AccountValue()
        ' Subtracts the percent of the account already tied up in positions. With an account value
        ' of 100,000 and BP of 60,000, 40 is taken off, so a request of 100 becomes 60. The
        ' chained lookup runs only when AccountValue found the account, which it needs to return
        ' more than 0.
        If dAcctValue > 0 Then fPercentBP -= CType(((dAcctValue - goBrokerManager.BrokerClients.Client(msBroker).AccountCollection.Account(msAccount).CurrentBP) / dAcctValue) * 100, Single)

        Dim nTrades As Integer = NumTrades()
        ' Floors the per-trade percent. For example, 60 over 3 trades gives 20, and 50 over 3
        ' gives 16. With no ticked rows fQty stays 0.
        If nTrades > 0 Then fQty = CType(Math.Floor(fPercentBP / nTrades), Single)

        fFundsNeeded = CType(dAcctValue * fPercentBP / 100, Single)
        For i = 0 To mdtOrders.Rows.Count - 1
            If mdtOrders.Rows(i)("Trade") Then
                dLastPrice = mdtOrders.Rows(i)("Last")
                eSymbolType = CType(mdtOrders.Rows(i)("SymbolType"), enuSymbolType)
                If dLastPrice > 0 Then
                    If eSymbolType = enuSymbolType.enuSymbolTypeStock Then
                        ' Per-trade percent of the account divided by price. For example, 20% of
                        ' 100,000 at a price of 50 gives 400 shares.
                        nQuantity = CType(Math.Floor((fQty * dAcctValue / 100 / dLastPrice)), Integer)

                        If bTradeInIncrements AndAlso nIncrements > 0 Then
                            ' The Integer conversion rounds to the nearest whole number, so with
                            ' increments of 100 a quantity of 260 becomes 300, not 200. Exact
                            ' halves round to even, so 250 becomes 200.
                            nQuantityTemp = CType((nQuantity / nIncrements), Integer) * nIncrements
                            ' With odd lots disallowed, a rounded 0 is kept. Otherwise a rounded 0
                            ' falls back to the unrounded quantity.
                            If Not bAllowOddLots Then
                                nQuantity = nQuantityTemp
                            ElseIf nQuantityTemp <> 0 Then
                                nQuantity = nQuantityTemp
                            End If

                        End If
                        mdtOrders.Rows(i)("Qty") = nQuantity
                        mdtOrders.Rows(i)("Net") = Math.Abs(nQuantity * dLastPrice)
                    ElseIf eSymbolType = enuSymbolType.enuSymbolTypeOption Then
                        dMargin = mdtOrders.Rows(i)("Margin")
                        If dMargin > 0 Then
                            ' Options are sized against the row's margin instead of the price, and
                            ' are skipped when no margin is known.
                            nQuantity = CType(Math.Floor((fQty * dAcctValue / 100 / dMargin)), Integer)
                            mdtOrders.Rows(i)("Qty") = nQuantity
                            mdtOrders.Rows(i)("Net") = Math.Abs(nQuantity * dMargin)
                        End If
                    End If
                End If
            End If
        Next i

        UpdateBPValue()

        Return fQty
    End Function

    ''' <summary>
    ''' Applies the full percent to every row, ticked or not, without subtracting existing
    ''' positions. Returns that percent of the account value. For example, 5% of 100,000 returns
    ''' 5,000, and a stock at 40 gets a quantity of 125 and a Net of 5,000.
    ''' </summary>
    Friend Function ModifyPercentAllocation(ByVal fPercentBP As Single) As Single
        Dim dLastPrice As Double
        Dim dValue As Double
        Dim dMargin As Double
        Dim fQty As Single
        Dim fFundsNeeded As Single
        Dim i As Integer
        Dim nQuantity As Integer
        Dim dAcctValue As Double
        Dim eSymbolType As enuSymbolType

        dAcctValue = AccountValue()
        fFundsNeeded = CType(dAcctValue * fPercentBP / 100, Single)
        For i = 0 To mdtOrders.Rows.Count - 1
            dLastPrice = mdtOrders.Rows(i)("Last")
            eSymbolType = CType(mdtOrders.Rows(i)("SymbolType"), enuSymbolType)
            If dLastPrice > 0 Then
                If eSymbolType = enuSymbolType.enuSymbolTypeStock Then
                    nQuantity = CType(Math.Floor((fPercentBP * dAcctValue / 100 / dLastPrice)), Integer)
                    mdtOrders.Rows(i)("Qty") = nQuantity
                    mdtOrders.Rows(i)("Net") = Math.Abs(nQuantity * dLastPrice)
                ElseIf eSymbolType = enuSymbolType.enuSymbolTypeOption Then
                    dMargin = mdtOrders.Rows(i)("Margin")
                    If dMargin > 0 Then
                        nQuantity = CType(Math.Floor((fPercentBP * dAcctValue / 100 / dMargin)), Integer)
                        mdtOrders.Rows(i)("Qty") = nQuantity
                        mdtOrders.Rows(i)("Net") = Math.Abs(nQuantity * dMargin)
                    End If
                End If
            End If
        Next i

        UpdateBPValue()

        Return fFundsNeeded
    End Function

    ''' <summary>
    ''' Returns parallel arrays with one entry per ticked row, in table order. With no ticked rows
    ''' each array is sized to an upper bound of -1, which is an empty array.
    ''' </summary>
    Friend Sub GetTradesToClose(ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As enuSymbolType)
        Dim i As Integer
        Dim nTrades As Integer

        nTrades = NumTrades()
        ReDim asSymbol(nTrades - 1)
        ReDim asCountry(nTrades - 1)
        ReDim asExchange(nTrades - 1)
        ReDim anSymbolType(nTrades - 1)

        ' Reused as the write index, so the fill loop must test the same Trade flag that NumTrades
        ' counted, or the arrays would be overrun or left short.
        nTrades = 0
        For i = 0 To mdtOrders.Rows.Count - 1
            If mdtOrders.Rows(i)("Trade") Then
                asSymbol(nTrades) = goGlobals.NativeSymbol(mdtOrders.Rows(i)("Symbol"))
                asCountry(nTrades) = mdtOrders.Rows(i)("Country")
                asExchange(nTrades) = mdtOrders.Rows(i)("Exchange")
                anSymbolType(nTrades) = mdtOrders.Rows(i)("SymbolType")

                nTrades = nTrades + 1
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Counts rows whose Trade flag is set. UseAllBP and GetTradesToClose use this count.
    ''' </summary>
    Private Function NumTrades() As Integer
        Dim i As Integer
        Dim nTrades As Integer

        For i = 0 To mdtOrders.Rows.Count - 1
            If mdtOrders.Rows(i)("Trade") Then nTrades = nTrades + 1
        Next i

        Return nTrades
    End Function
End Class
