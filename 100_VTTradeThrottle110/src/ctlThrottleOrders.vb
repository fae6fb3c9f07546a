' Shows throttle trades as rows in an order grid and lets the user tick which ones to trade. It
' resizes quantities from last prices, margins and account value, and shows the buying power those
' rows need. It raises events to submit the ticked orders or to chart a symbol. Initialize must
' run first, because it builds mdtOrders, the mdvOrders view bound to tdbOrders, and the grid
' wrapper. AddOrders then fills the rows and keeps the trade collection that the submit click and
' SetDirection work on. Every sizing method rewrites the Qty and Net cells and ends with
' UpdateBPValue or Refresh. mbCloseTrades switches between sizing new positions and closing
' existing ones, where quantities are kept and Buy/Sell is reversed.
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modGeneral
Imports ZenveLor.modLocalize
Imports VTTradePlanEngine110
Imports ZenveLor.modOTError
Imports ZenveLor.modTradeObjects
Imports ZenveLor
Imports SyvaNo

Friend Class ctlThrottleOrders
    Inherits ctlBase


    ' the events which are raised by the control
    Friend Event OnSubmitOrders(ByVal colTrades As SortedList(Of String, TypeThrottleTrade), ByVal bCloseTrades As Boolean)
    ''' <summary>
    ''' Raised from the selection handler with the symbol already converted back from display form
    ''' by NativeSymbol.
    ''' </summary>
    Friend Event OnChartSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    ''' <summary>
    ''' Created in InitializeGrid around tdbOrders; its SelectionChanged event is wired with
    ''' AddHandler there, not by a Handles clause.
    ''' </summary>
    Private WithEvents moGridOrders As VelnoMex.CGrid
    ''' <summary>
    ''' Assigned in Initialize from tdbOrders.Controls index 1; because it is WithEvents, the Scroll
    ''' handler attaches on that assignment.
    ''' </summary>
    Private WithEvents moHScrollBar As System.Windows.Forms.HScrollBar
    ''' <summary>
    ''' Assigned in Initialize from tdbOrders.Controls index 0.
    ''' </summary>
    Private WithEvents moVScrollBar As System.Windows.Forms.VScrollBar

    ''' <summary>
    ''' One row per displayed trade, with primary key Symbol+Country+Exchange+SymbolType. Symbol
    ''' holds the display form, so code that builds keys converts it with NativeSymbol first.
    ''' </summary>
    Friend mdtOrders As DataTable
    ''' <summary>
    ''' The grid is bound to this view, so row indices that come from grid events and selections
    ''' index the view, not mdtOrders.Rows.
    ''' </summary>
    Private mdvOrders As DataView
    ''' <summary>
    ''' The same collection reference passed to AddOrders. It can hold trades that have no grid row,
    ''' such as basket trades with bTrade False.
    ''' </summary>
    Private mcolThrottleTrades As SortedList(Of String, TypeThrottleTrade) ' order info for each trade

    ' keeping track of the scroll values
    Private mnVScrollValue As Integer
    ''' <summary>
    ''' Written only by the scroll handlers in this code.
    ''' </summary>
    Private mnHScrollValue As Integer

    ''' <summary>
    ''' UpdateLastPrices does nothing while this is Nothing, which it is until Initialize assigns
    ''' it.
    ''' </summary>
    Private moDataManager As IDataManager
    ''' <summary>
    ''' Broker and account are used both for CreateKey lookups and to find the account in
    ''' AccountValue.
    ''' </summary>
    Private msBroker As String
    Private msAccount As String

    ''' <summary>
    ''' Basket mode shows only trades flagged bTrade, shows Name instead of Group, and zeroes the
    ''' quantity of unticked rows.
    ''' </summary>
    Private mbBasketTrader As Boolean
    ''' <summary>
    ''' Close mode reverses the Buy/Sell direction, keeps existing quantities, and labels the total
    ''' as a value instead of required BP.
    ''' </summary>
    Private mbCloseTrades As Boolean


#Region "General Functions"
    Protected Overrides Sub TranslateForm()
        cmdSubmitOrders.Text = TL("&Submit Orders")
    End Sub

    ''' <summary>
    ''' Builds a fresh collection with only the ticked rows whose key exists in mcolThrottleTrades,
    ''' copying each stored trade with nQuantity replaced by the grid's Qty. Ticked rows with no
    ''' matching key are skipped silently. The exception is caught only when FilterNativeException
    ''' returns True; otherwise it propagates.
    ''' </summary>
    Friend Sub cmdPlaceOrder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSubmitOrders.Click

        Dim sNativeInfo As String = String.Empty
        Try

            Dim sKey As String
            Dim colThrottleTrades As New SortedList(Of String, TypeThrottleTrade)

            For nFor As Integer = 0 To mdtOrders.Rows.Count - 1
                If CBool(mdtOrders.Rows(nFor)("Trade")) Then
                    ' The grid stores DisplaySymbol output, so it is converted back to match the
                    ' native symbol used in the stored keys.
                    Dim sTradeSymbol As String = goGlobals.NativeSymbol(CStr(mdtOrders.Rows(nFor)("Symbol")))
                    Dim sTradeCountry As String = CStr(mdtOrders.Rows(nFor)("Country"))
                    Dim sTradeExchange As String = CStr(mdtOrders.Rows(nFor)("Exchange"))
                    Dim nSymbolType As enuSymbolType = mdtOrders.Rows(nFor)("SymbolType")
                    ' A row is submitted only if CreateKey yields the same string under which the
                    ' caller keyed that trade in the collection given to AddOrders.
                    sKey = VTTradePlanEngine110.CTradePlanUtils.CreateKey(msBroker, msAccount, sTradeSymbol, sTradeCountry, sTradeExchange, nSymbolType)

                    If mcolThrottleTrades.ContainsKey(sKey) Then
                        Dim oTrade As TypeThrottleTrade = mcolThrottleTrades.Item(sKey)
                        ' AddOrders stored the absolute quantity, so the submitted nQuantity is
                        ' non-negative and direction stays in the trade's bLong.
                        oTrade.nQuantity = mdtOrders.Rows(nFor)("Qty")
                        colThrottleTrades.Add(sKey, oTrade)
                    End If
                End If
            Next

            ' Raised even when no row is ticked, in which case the collection is empty.
            RaiseEvent OnSubmitOrders(colThrottleTrades, mbCloseTrades)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ' clicking on a row in the grid will Chart it
    Private Sub moGridOrders_SelectionChanged()
        ' chart on click
        If tdbOrders.Col > 0 Then
            ' The whole selection path is skipped while the current column index is 0, so only
            ' selections in later columns chart.
            If tdbOrders.SelectedRows.Count > 0 Then
                Dim nRow As Integer
                nRow = tdbOrders.SelectedRows.Item(0)
                ' The selected index refers to the bound view; an index outside it ends the
                ' handler without charting.
                If nRow < 0 Or nRow >= mdvOrders.Count Then Exit Sub

                Dim nSymbolType As enuSymbolType
                Dim sCountry As String
                Dim sExchange As String

                ' Holding Shift charts the row's whole group instead of its single symbol.
                If (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                    Dim sGroup As String = CStr(mdvOrders.Item(nRow).Item("Group"))
                    goWorld.ChartGroup(sGroup)
                Else
                    Dim sSymbol As String = goGlobals.NativeSymbol(CStr(mdvOrders.Item(nRow).Item("Symbol")))
                    sCountry = CStr(mdvOrders.Item(nRow).Item("Country"))
                    sExchange = CStr(mdvOrders.Item(nRow).Item("Exchange"))
                    nSymbolType = CType(mdvOrders.Item(nRow).Item("SymbolType"), enuSymbolType)
                    RaiseEvent OnChartSymbol(sSymbol, sCountry, sExchange, nSymbolType)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only the Trade column is unlocked, so this runs after a tick changes, and the BP summary is
    ''' recomputed from the ticked rows.
    ''' </summary>
    Private Sub tdbOrders_AfterColUpdate(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbOrders.AfterColUpdate
        Dim sNativeInfo As String = String.Empty
        Try
            UpdateBPValue()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' The space key flips Trade on the first selected row. Any other key returns at once.
    ''' </summary>
    Private Sub tdbOrders_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tdbOrders.KeyPress
        Dim sNativeInfo As String = String.Empty
        Try
            If Not e.KeyChar = Chr(32) Then Exit Sub

            If tdbOrders.SelectedRows.Count > 0 Then
                Dim bTrade As Boolean
                Dim nRow As Integer

                nRow = tdbOrders.SelectedRows.Item(0)
                If nRow < 0 Or nRow >= mdvOrders.Count Then Exit Sub

                ' Writing through the view row updates the underlying mdtOrders row that
                ' UpdateBPValue and the submit click read.
                bTrade = Not CBool(mdvOrders.Item(nRow).Item("Trade"))
                mdvOrders.Item(nRow).Item("Trade") = bTrade
                Refresh()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Sorting is off, so a header click only clears the row selection by passing -1.
    ''' </summary>
    Private Sub tdbOrders_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOrders.HeadClick
        Dim sNativeInfo As String = String.Empty
        Try
            moGridOrders.SelectRow(-1)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Called for Last and Net because InitializeGrid sets their NumberFormat to "FormatText
    ''' Event". Net is shown as currency. Last is rounded by RoundPrice to a 0.00001 step for
    ''' currency pairs and spot rates, and to 0.01 for every other type. Other columns keep the
    ''' grid's default text.
    ''' </summary>
    Private Sub tdbOpenOrders_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOrders.FormatText

        Dim sNativeInfo As String = String.Empty
        Try
            Dim dValue As Double
            Dim sCol As String
            Dim nSymbolType As enuSymbolType

            sCol = e.Column.DataField

            ' is the row in range?
            If e.Row < 0 Or e.Row >= mdvOrders.Count Then
                Exit Sub
            End If

            If StrComp(sCol, "Net", CompareMethod.Text) = 0 Then
                dValue = CDbl(mdvOrders.Item(e.Row).Item(sCol))
                e.Value = Format(dValue, "currency")

            ElseIf (StrComp(sCol, "Last", CompareMethod.Text) = 0) Then
                nSymbolType = CType(mdvOrders.Item(e.Row).Item("SymbolType"), enuSymbolType)
                dValue = CDbl(mdvOrders.Item(e.Row).Item(sCol))
                If nSymbolType = enuSymbolType.eCurr_Pair Or nSymbolType = enuSymbolType.eCurr_SpotRate Then
                    e.Value = COrderUtils.RoundPrice(dValue, 0.00001).ToString
                Else
                    e.Value = COrderUtils.RoundPrice(dValue, 0.01).ToString
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Only column D has FetchStyle enabled in InitializeGrid. Its text is green when it is "Buy"
    ''' (case-insensitive) and red for anything else.
    ''' </summary>
    Private Sub tdbOpenOrders_FetchRowStyle(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbOrders.FetchCellStyle
        Dim sNativeInfo As String = String.Empty
        Try
            Dim bBuy As Boolean
            Dim sCol As String

            sCol = e.Column.DataColumn.DataField

            ' is the row in range?
            If e.Row < 0 Or e.Row >= mdvOrders.Count Then
                Exit Sub
            End If

            If StrComp(sCol, "D", CompareMethod.Text) = 0 Then
                bBuy = StrComp(CStr(mdvOrders.Item(e.Row).Item(sCol)), "Buy", CompareMethod.Text) = 0
                If bBuy Then
                    e.CellStyle.ForeColor = Color.Green
                Else
                    e.CellStyle.ForeColor = Color.Red
                End If
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the vertical scroll position.
    ''' </summary>
    Private Sub moVScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moVScrollBar.Scroll
        Dim sNativeInfo As String = String.Empty
        Try
            mnVScrollValue = moVScrollBar.Value

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
    ''' <summary>
    ''' Stores the horizontal scroll position.
    ''' </summary>
    Private Sub moHScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moHScrollBar.Scroll
        Dim sNativeInfo As String = String.Empty
        Try
            mnHScrollValue = moHScrollBar.Value

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub
#End Region

#Region "Helper Functions"
    ''' <summary>
    ''' Order matters: the mode flags are set before InitializeGrid, which uses them to pick visible
    ''' columns. The table must exist before the view, and the view before the grid binds to it. The
    ''' scroll bars are taken by child index, so the grid's first two child controls must be the
    ''' vertical and horizontal bars.
    ''' </summary>
    Friend Sub Initialize(ByVal oINI As CIni, ByVal sBroker As String, ByVal sAccount As String, ByVal oDataManager As IDataManager, ByVal bBasketTrader As Boolean, ByVal bCloseTrades As Boolean)

        mbBasketTrader = bBasketTrader
        mbCloseTrades = bCloseTrades

        InitializeDataTable()
        mdvOrders = New DataView(mdtOrders)
        InitializeGrid(oINI)
        ' Vertical bar at index 0, horizontal at index 1.
        moVScrollBar = tdbOrders.Controls.Item(0)
        moHScrollBar = tdbOrders.Controls.Item(1)

        moDataManager = oDataManager
        msBroker = sBroker
        msAccount = sAccount
    End Sub

    ''' <summary>
    ''' All 13 columns are created here, and their order matches the default widths in
    ''' InitializeGrid. Because of the composite primary key, adding two trades with the same
    ''' symbol, country, exchange and type makes Rows.Add throw a ConstraintException.
    ''' </summary>
    Private Sub InitializeDataTable()
        mdtOrders = New DataTable("Orders")
        mdtOrders.Columns.Add("Trade", System.Type.GetType("System.Boolean"))
        mdtOrders.Columns.Add("D", System.Type.GetType("System.String"))
        mdtOrders.Columns.Add("Qty", System.Type.GetType("System.Single"))
        mdtOrders.Columns.Add("Symbol", System.Type.GetType("System.String"))
        mdtOrders.Columns.Add("Name", System.Type.GetType("System.String"))
        mdtOrders.Columns.Add("Group", System.Type.GetType("System.String"))
        mdtOrders.Columns.Add("Last", System.Type.GetType("System.Double"))
        mdtOrders.Columns.Add("Net", System.Type.GetType("System.Double"))
        mdtOrders.Columns.Add("Country", System.Type.GetType("System.String"))
        mdtOrders.Columns.Add("Exchange", System.Type.GetType("System.String"))
        mdtOrders.Columns.Add("SymbolType", System.Type.GetType("System.Int16"))
        mdtOrders.Columns.Add("Margin", System.Type.GetType("System.Double"))
        mdtOrders.Columns.Add("Choke Level", System.Type.GetType("System.Double"))
        ' VB array bounds are inclusive, so columns(3) holds the four key columns at indices 0 to
        ' 3.
        Dim columns(3) As DataColumn
        columns(0) = mdtOrders.Columns("Symbol")
        columns(1) = mdtOrders.Columns("Country")
        columns(2) = mdtOrders.Columns("Exchange")
        columns(3) = mdtOrders.Columns("SymbolType")
        mdtOrders.PrimaryKey = columns
    End Sub

    Private Sub InitializeGrid(ByVal oINI As CIni)

        ' One default width per table column, in the order InitializeDataTable adds them.
        Dim nDefaultWidth() As Integer = New Integer() {38, 25, 30, 48, 225, 125, 44, 55, 10, 10, 10, 10, 40}

        VelnoMex.CGrid.InitGrid(tdbOrders)
        VelnoMex.CGrid.LoadGrid(oINI, tdbOrders, nDefaultWidth)

        moGridOrders = New CGrid(tdbOrders, CGrid.enuMultiSelect.eMultiSelect_AllowOne, False)
        moGridOrders.PageOneRow = True
        AddHandler moGridOrders.SelectionChanged, AddressOf moGridOrders_SelectionChanged

        tdbOrders.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbOrders.AllowColSelect = False
        tdbOrders.FetchRowStyles = True
        tdbOrders.AllowSort = False

        tdbOrders.Splits(0).AllowColMove = False

        ' This NumberFormat value hands the display text of Last and Net to the FormatText
        ' handler.
        tdbOrders.Splits(0).DisplayColumns("Last").DataColumn.NumberFormat = "FormatText Event"
        tdbOrders.Splits(0).DisplayColumns("Net").DataColumn.NumberFormat = "FormatText Event"

        ' Binding happens before the DisplayColumns lookups below, which need the bound columns to
        ' exist.
        tdbOrders.SetDataBinding(mdvOrders, "", True)

        ' D is hidden only for a basket trader that is not closing. Name is shown only in basket
        ' mode and Group only outside it.
        tdbOrders.Splits(0).DisplayColumns("D").Visible = (mbBasketTrader = False Or mbCloseTrades = True)
        tdbOrders.Splits(0).DisplayColumns("Name").Visible = mbBasketTrader
        tdbOrders.Splits(0).DisplayColumns("Group").Visible = Not mbBasketTrader
        tdbOrders.Splits(0).DisplayColumns("Country").Visible = False
        tdbOrders.Splits(0).DisplayColumns("Exchange").Visible = False
        tdbOrders.Splits(0).DisplayColumns("SymbolType").Visible = False

        tdbOrders.Splits(0).DisplayColumns("Margin").Visible = False
        tdbOrders.Splits(0).DisplayColumns("Choke Level").Visible = False

        ' Enables the FetchCellStyle handler for column D, which colours Buy green and Sell red.
        tdbOrders.Splits(0).DisplayColumns("D").FetchStyle = True

        ' lock all columns except the Trade Column
        For N As Integer = 0 To tdbOrders.Splits(0).DisplayColumns.Count - 1
            ' Every column whose caption is not "Trade" is locked, so the tick box is the only
            ' editable cell and AfterColUpdate fires only for it.
            tdbOrders.Splits(0).DisplayColumns(N).Locked = Not tdbOrders.Splits(0).DisplayColumns(N).DataColumn.Caption = "Trade"
        Next N

    End Sub
    ''' <summary>
    ''' Hides the BP and account labels and the Name column when compact. The Static width persists
    ''' between calls, so expanding restores the width saved by the last compact call. Expanding
    ''' makes Name visible whatever the mode.
    ''' </summary>
    Public Sub CompactDisplay(ByVal bCompact As Boolean)
        Static nNameWidth As Integer ' keeps track of the width of the Name column
        lblBP.Visible = Not bCompact
        lblBPRequired.Visible = Not bCompact
        lblAccount.Visible = Not bCompact
        lblAccountSource.Visible = Not bCompact
        tdbOrders.Splits(0).DisplayColumns("Name").Visible = Not bCompact
        If bCompact Then
            nNameWidth = tdbOrders.Splits(0).DisplayColumns("Name").Width
        Else
            tdbOrders.Splits(0).DisplayColumns("Name").Width = nNameWidth
        End If
    End Sub

    ''' <summary>
    ''' Saves the grid layout, then disposes and clears the table, view and grid wrapper. Any later
    ''' call that touches mdtOrders would fail, so this must be the last call.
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
    ''' Sets bLong on every stored trade. It loops over a copy because assigning Item on
    ''' mcolThrottleTrades inside a loop over its own Keys would invalidate that enumerator. The
    ''' grid's D column is not rebuilt, so the new direction shows only after the next AddOrders.
    ''' </summary>
    Public Sub SetDirection(ByVal bLong As Boolean)
        Dim oThrottleTrade As TypeThrottleTrade
        Dim sKey As String
        Dim colCopy As New SortedList(Of String, TypeThrottleTrade)(mcolThrottleTrades)
        For Each sKey In colCopy.Keys
            oThrottleTrade = mcolThrottleTrades.Item(sKey)
            oThrottleTrade.bLong = bLong
            mcolThrottleTrades.Item(sKey) = oThrottleTrade
        Next
    End Sub

    ''' <summary>
    ''' For each row, takes the price from the trade plan's matching throttle trade in close mode,
    ''' or otherwise from the last bar of the main periodicity data. It then rounds Last and
    ''' recomputes Net. Rows whose price stays 0 are left untouched. Example: a stock row with Qty
    ''' 100 and last price 25.5 gets Net 2550. A future with Qty 2 and Margin 5000 gets Net 10000.
    ''' </summary>
    Friend Sub UpdateLastPrices()
        Dim dtLastBar As Date
        Dim nLastBar As Integer

        If moDataManager Is Nothing Then Exit Sub

        Dim colThrottleTrades As SortedList(Of String, TypeThrottleTrade) = goBrokerManager.TradePlanManager.ThrottleTrades

        For N As Integer = 0 To mdtOrders.Rows.Count - 1
            Dim drThisRow As DataRow
            drThisRow = mdtOrders.Rows(N)
            Dim sSymbol As String = goGlobals.NativeSymbol(CStr(drThisRow.Item("Symbol")))
            Dim sCountry As String = CStr(drThisRow.Item("Country"))
            Dim sExchange As String = CStr(drThisRow.Item("Exchange"))
            Dim nSymbolType As enuSymbolType = drThisRow.Item("SymbolType")
            ' Qty is a Single column; converting it to Integer rounds to the nearest whole number.
            Dim nquantity As Integer = drThisRow.Item("Qty")

            Dim dLastPrice As Double = 0
            Dim dMargin As Double

            ' The trade plan branch runs only in close mode and only when its collection has
            ' entries; otherwise the data manager path is used.
            If mbCloseTrades AndAlso colThrottleTrades IsNot Nothing AndAlso colThrottleTrades.Count > 0 Then
                For Each oThrottleTrade As TypeThrottleTrade In colThrottleTrades.Values
                    With oThrottleTrade
                        ' The first trade matching all four symbol fields supplies the price. When
                        ' none matches, dLastPrice stays 0 and the row is skipped below.
                        If .oSymbol.sSymbol = sSymbol _
                            AndAlso .oSymbol.sCountry = sCountry _
                            AndAlso .oSymbol.sExchange = sExchange _
                            AndAlso .oSymbol.nSymbolType = nSymbolType Then

                            dLastPrice = .dLastPrice
                            'Get the choke stop value for the long * short trades
                            If Not mbBasketTrader Then
                                ' The choke stop is copied only outside basket mode; Choke Level
                                ' stays empty in basket mode.
                                mdtOrders.Rows(N).Item("Choke Level") = .dChokeStop
                            End If
                            Exit For
                        End If
                    End With
                Next
            Else
                Dim oDP As CNSDPBase = moDataManager.GetDP(sSymbol, sCountry, sExchange, nSymbolType, goGlobals.MainPeriodicity, goGlobals.MainCompression)
                ' Without records no price is read, dLastPrice stays 0, and the row keeps its old
                ' values.
                If oDP IsNot Nothing AndAlso oDP.NumRec > 0 Then
                    moDataManager.GetLastBarInfo(oDP, True, nLastBar, dtLastBar, dLastPrice)
                End If
                oDP = Nothing
            End If

            If dLastPrice > 0 Then
                If nSymbolType = enuSymbolType.eCurr_Pair Or nSymbolType = enuSymbolType.eCurr_SpotRate Then
                    ' The rounded price is stored as a string, which the Double column converts
                    ' back to a number.
                    mdtOrders.Rows(N).Item("Last") = COrderUtils.RoundPrice(dLastPrice, 0.00001).ToString
                Else
                    mdtOrders.Rows(N).Item("Last") = COrderUtils.RoundPrice(dLastPrice, 0.01).ToString
                End If
                ' Only stocks and futures get a new Net; other symbol types keep the Net set by
                ' AddOrders. A future with no positive margin also keeps its Net.
                If nSymbolType = enuSymbolType.eStk Then
                    mdtOrders.Rows(N).Item("Net") = System.Math.Abs(nquantity * dLastPrice)
                ElseIf nSymbolType = enuSymbolType.eFuture Then
                    dMargin = CDbl(drThisRow("Margin"))
                    If dMargin > 0 Then
                        mdtOrders.Rows(N).Item("Net") = System.Math.Abs(nquantity * dMargin)
                    End If
                End If
            End If
        Next N
        UpdateBPValue()
    End Sub

    ''' <summary>
    ''' Works out a per-trade amount dInvest and sizes each priced stock or future row from it. In
    ''' close mode dInvest is not computed and the existing Qty is reused, so only Net changes.
    ''' </summary>
    Friend Sub UpdateQuantities(ByVal nMethod As ZenveLor.ITradePlanManager.enuInvestmentMethod, ByVal fValue As Single, ByVal bTradeInIncrements As Boolean, ByVal nIncrements As Integer)
        Dim dInvest As Single
        Dim dPrice As Double
        Dim dMargin As Double

        If Not mbCloseTrades Then
            ' ePercentOfAcct divides fValue by the ticked count as it stands. ePercentOfBP takes
            ' that percent of AccountValue per ticked row: 100000 account, 50 and 4 ticked rows
            ' give 12500 each. eAmtPerTrade uses fValue as is. eAmtOfAcct takes the percent of
            ' AccountValue for each trade without dividing.
            Dim nNumTrades As Integer = NumTrades()
            Select Case nMethod
                Case ZenveLor.ITradePlanManager.enuInvestmentMethod.ePercentOfAcct
                    If nNumTrades > 0 Then
                        dInvest = fValue / nNumTrades
                    End If
                Case ZenveLor.ITradePlanManager.enuInvestmentMethod.ePercentOfBP
                    If nNumTrades > 0 Then
                        dInvest = CSng(AccountValue() * fValue / 100 / nNumTrades)
                    End If
                Case ZenveLor.ITradePlanManager.enuInvestmentMethod.eAmtPerTrade
                    dInvest = fValue
                Case ZenveLor.ITradePlanManager.enuInvestmentMethod.eAmtOfAcct
                    dInvest = CSng(AccountValue() * fValue / 100)
                Case Else
                    ' An unknown method leaves dInvest at 0, so every sized row gets quantity 0.
                    Debug.Assert(False)
            End Select
        End If

        Dim nQty As Integer
        Dim bTradeThis As Boolean
        Dim N As Integer
        For N = 0 To mdtOrders.Rows.Count - 1
            'Get the last price
            dPrice = CDbl(mdtOrders.Rows(N).Item("Last"))
            Dim nSymbolType As enuSymbolType = mdtOrders.Rows(N).Item("SymbolType")

            'boolean to indicate if the row is checked for trading
            bTradeThis = CBool(mdtOrders.Rows(N).Item("Trade"))

            ' Rows without a positive last price keep their Qty and Net.
            If dPrice > 0 Then
                If nSymbolType = enuSymbolType.eStk Then
                    'It's a Stock
                    If mbBasketTrader And Not mbCloseTrades And bTradeThis = False Then
                        nQty = 0
                        mdtOrders.Rows(N).Item("Qty") = 0
                    Else
                        If mbCloseTrades Then
                            nQty = mdtOrders.Rows(N).Item("Qty")
                        Else
                            ' Example: 12500 to invest at a price of 40 gives Floor(312.5) = 312
                            ' shares.
                            nQty = CInt(Math.Floor(dInvest / dPrice))
                            If bTradeInIncrements AndAlso nIncrements > 0 Then
                                ' must trade evenly divisible by nIncrements
                                nQty = CInt(nQty / nIncrements) * nIncrements
                            End If
                            mdtOrders.Rows(N).Item("Qty") = nQty  'adjust qty in the grid per what nInvest 
                        End If
                    End If
                    ' Runs for zeroed and kept rows as well, so an unticked basket stock ends with
                    ' Net 0.
                    mdtOrders.Rows(N).Item("Net") = System.Math.Abs(nQty * dPrice)
                ElseIf nSymbolType = enuSymbolType.eFuture Then
                    dMargin = CDbl(mdtOrders.Rows(N).Item("Margin"))
                    If dMargin > 0 Then
                        'It's a Future
                        If mbBasketTrader And Not mbCloseTrades And bTradeThis = False Then
                            nQty = 0
                            mdtOrders.Rows(N).Item("Qty") = 0
                        Else
                            If mbCloseTrades Then
                                nQty = mdtOrders.Rows(N).Item("Qty")
                            Else
                                ' Futures are sized against margin and never rounded to
                                ' increments: 12500 with margin 4000 gives 3 contracts and Net
                                ' 12000.
                                nQty = CInt(Math.Floor(dInvest / dMargin))
                                mdtOrders.Rows(N).Item("Qty") = nQty  'adjust qty in the grid per what nInvest 
                            End If
                        End If
                        mdtOrders.Rows(N).Item("Net") = System.Math.Abs(nQty * dMargin)
                    End If
                End If
            End If
        Next
        Refresh()
    End Sub


    ''' <summary>
    ''' Replaces all rows with one per trade. In basket mode only trades with bTrade are added,
    ''' ticked; otherwise every trade is added and ticked. Keeps colTrades itself as
    ''' mcolThrottleTrades for the submit click. A duplicate symbol key makes Rows.Add throw.
    ''' </summary>
    Friend Sub AddOrders(ByVal colTrades As SortedList(Of String, TypeThrottleTrade))
        Dim bBuy As Boolean

        ' reset the datable
        mdtOrders.Rows.Clear()

        For Each oThrottleTrade As TypeThrottleTrade In colTrades.Values
            Dim drNewOrder As DataRow
            drNewOrder = mdtOrders.NewRow()
            drNewOrder("Trade") = CBool(IIf(mbBasketTrader, oThrottleTrade.bTrade, True))
            ' Direction: a long trade is Buy when opening and Sell when closing; a short trade is
            ' Sell when opening and Buy when closing.
            If oThrottleTrade.bLong Then
                bBuy = Not mbCloseTrades
            Else
                bBuy = mbCloseTrades
            End If
            drNewOrder("D") = CStr(IIf(bBuy, "Buy", "Sell"))
            ' Quantity is stored unsigned because direction is carried by the D column.
            drNewOrder("Qty") = System.Math.Abs(oThrottleTrade.nQuantity)
            ' Stored in display form; the submit, chart and price code convert it back with
            ' NativeSymbol.
            drNewOrder("Symbol") = goGlobals.DisplaySymbol(oThrottleTrade.oSymbol.sSymbol)
            drNewOrder("Group") = oThrottleTrade.oSymbol.sGroup

            drNewOrder("Name") = oThrottleTrade.oSymbol.sName
            drNewOrder("Last") = oThrottleTrade.dLastPrice
            drNewOrder("Net") = oThrottleTrade.dFundsNeeded
            drNewOrder("Country") = oThrottleTrade.oSymbol.sCountry
            drNewOrder("Exchange") = oThrottleTrade.oSymbol.sExchange
            drNewOrder("SymbolType") = oThrottleTrade.oSymbol.nSymbolType
            ' Margin is kept in a hidden column for sizing futures. Choke Level is left empty here
            ' and filled only by UpdateLastPrices.
            drNewOrder("Margin") = oThrottleTrade.dMargin
            If (Not mbBasketTrader) OrElse oThrottleTrade.bTrade Then
                mdtOrders.Rows.Add(drNewOrder)
            End If
        Next

        mcolThrottleTrades = colTrades
        UpdateBPValue()
    End Sub

    ''' <summary>
    ''' The Do…Loop runs once and serves as a block to leave early. Any missing broker manager,
    ''' client, account collection or account leaves the total at 0, which callers treat as "no
    ''' account".
    ''' </summary>
    Private Function AccountValue() As Double
        Dim dAccounttotal As Double
        Dim oAccount As ZenveLor.IAccount
        Dim oBrokerClient As ZenveLor.IBrokerClient

        dAccounttotal = 0

        Do
            If goBrokerManager Is Nothing Then Exit Do
            If goBrokerManager.BrokerClients Is Nothing Then Exit Do
            If goBrokerManager.BrokerClients.ContainsClient(msBroker) = False Then Exit Do
            oBrokerClient = goBrokerManager.BrokerClients.Client(msBroker)
            If oBrokerClient Is Nothing OrElse oBrokerClient.AccountCollection Is Nothing Then Exit Do
            If oBrokerClient.AccountCollection.ContainsAccount(msAccount) = False Then Exit Do
            oAccount = oBrokerClient.AccountCollection.Account(msAccount)
            If oAccount Is Nothing Then Exit Do

            ' Total is buying power plus the absolute value of long and short positions: BP 50000,
            ' longs 30000 and shorts −20000 give 100000.
            dAccounttotal = oAccount.CurrentBP + System.Math.Abs(oAccount.LongPositionsValue) + System.Math.Abs(oAccount.ShortPositionsValue)

            Exit Do
        Loop


        Return dAccounttotal
    End Function


    ''' <summary>
    ''' Sums Net over the ticked rows and shows it as currency with its percentage of AccountValue.
    ''' Example: 25000 against 100000 shows "(25%)". When the account value is zero or negative the
    ''' labels keep their old text, which also avoids dividing by zero.
    ''' </summary>
    Private Sub UpdateBPValue()
        Dim nRow As Integer
        Dim dBPRequired As Double = 0

        For nRow = 0 To mdtOrders.Rows.Count - 1
            If mdtOrders.Rows(nRow).Item("Trade") Then
                dBPRequired += CDbl(mdtOrders.Rows(nRow).Item("Net"))
            End If
        Next nRow

        Dim dAccounttotal As Double = AccountValue()
        If dAccounttotal <= 0 Then Exit Sub

        ' mbCloseTrades will tell us if we're throttling trades or closing them
        lblBP.Text = TL(CStr(IIf(mbCloseTrades, "Value: ", "Required BP: ")))
        lblBPRequired.Text = TL(Format(dBPRequired, "currency") & " (" & CStr(Math.Round(dBPRequired / dAccounttotal * 100, 2)) & "%)")
        lblAccountSource.Text = TL(msAccount)
        Refresh()
    End Sub

    ''' <summary>
    ''' Spreads what is left of fPercentBP, after the share of the account already in positions,
    ''' evenly over the ticked rows, flooring each row to a whole percent. Only ticked stock and
    ''' future rows with a price are resized. Returns that per-row percent.
    ''' </summary>
    Friend Function UseAllBP(ByVal fPercentBP As Single, ByVal bTradeInIncrements As Boolean, ByVal nIncrements As Integer, ByVal bAllowOddLots As Boolean) As Single

        Dim dInvest As Single
        Dim nQty As Integer
        Dim dPrice As Double

        Dim nRow As Integer
        Dim dAccounttotal As Double
        Dim dMargin As Double

        dAccounttotal = AccountValue()

        If dAccounttotal > 0 Then
            ' Example: account 100000 with CurrentBP 60000 means 40% is in positions, so 100
            ' becomes 60. The lookup chain is known to exist here because AccountValue returned a
            ' positive total.
            fPercentBP -= CSng((dAccounttotal - goBrokerManager.BrokerClients.Client(msBroker).AccountCollection.Account(msAccount).CurrentBP) / dAccounttotal * 100)
        End If

        ' set rows to trade
        Dim nNumTrades As Integer = NumTrades()
        If nNumTrades > 0 Then
            ' With 60 left and 3 ticked rows each row gets Floor(20) = 20%. With no ticked rows
            ' dInvest stays 0.
            dInvest = CSng(Math.Floor(fPercentBP / nNumTrades))
        End If

        Dim nRound As Integer
        For nRow = 0 To mdtOrders.Rows.Count - 1
            If mdtOrders.Rows(nRow).Item("Trade") Then
                dPrice = CDbl(mdtOrders.Rows(nRow).Item("Last"))
                Dim nSymbolType As enuSymbolType = mdtOrders.Rows(nRow).Item("SymbolType")

                If dPrice > 0 Then
                    If nSymbolType = enuSymbolType.eStk Then
                        ' 20% of 100000 at a price of 50 gives Floor(400) = 400 shares.
                        nQty = CInt(Math.Floor(dInvest * dAccounttotal / 100 / dPrice))
                        If bTradeInIncrements AndAlso nIncrements > 0 Then
                            ' The same round-to-nearest CInt step as in UpdateQuantities: 430 with
                            ' increments of 100 rounds to 400.
                            nRound = CInt(nQty / nIncrements) * nIncrements
                            If Not bAllowOddLots Then
                                nQty = nRound
                            Else
                                ' With bAllowOddLots True and a rounded size of zero, the
                                ' unrounded quantity is kept instead.
                                If nRound <> 0 Then
                                    nQty = nRound
                                End If
                            End If
                        End If
                        mdtOrders.Rows(nRow).Item("Qty") = nQty
                        mdtOrders.Rows(nRow).Item("Net") = System.Math.Abs(nQty * dPrice)
                    Else
                        If nSymbolType = enuSymbolType.eFuture Then
                            dMargin = CDbl(mdtOrders.Rows(nRow).Item("Margin"))
                            If dMargin > 0 Then
                                ' Futures use margin instead of price and skip increment rounding.
                                nQty = CInt(Math.Floor(dInvest * dAccounttotal / 100 / dMargin))
                                mdtOrders.Rows(nRow).Item("Qty") = nQty
                                mdtOrders.Rows(nRow).Item("Net") = System.Math.Abs(nQty * dMargin)
                            End If
                        End If
                    End If
                End If
            End If
        Next
        UpdateBPValue()
        Return dInvest
    End Function

    ''' <summary>
    ''' Sizes every priced stock or future row, ticked or not, to fPercentBP of AccountValue each,
    ''' without increment rounding. Returns that amount in currency. Example: account 100000 at 5%
    ''' returns 5000, and a stock at 20 gets 250 shares. With no account the total is 0 and every
    ''' sized row gets quantity 0.
    ''' </summary>
    Friend Function ModifyPercentAllocation(ByVal fPercentBP As Single) As Single

        Dim dInvest As Single
        Dim nQty As Integer
        Dim dPrice As Double

        Dim nRow As Integer
        Dim dAccounttotal As Double
        Dim dMargin As Double

        dAccounttotal = AccountValue()

        dInvest = CSng(dAccounttotal * fPercentBP / 100)

        For nRow = 0 To mdtOrders.Rows.Count - 1
            dPrice = CDbl(mdtOrders.Rows(nRow).Item("Last"))
            Dim nSymbolType As enuSymbolType = mdtOrders.Rows(nRow).Item("SymbolType")

            If dPrice > 0 Then
                If nSymbolType = enuSymbolType.eStk Then
                    nQty = CInt(Math.Floor(fPercentBP * dAccounttotal / 100 / dPrice))
                    mdtOrders.Rows(nRow).Item("Qty") = nQty
                    mdtOrders.Rows(nRow).Item("Net") = System.Math.Abs(nQty * dPrice)
                Else
                    If nSymbolType = enuSymbolType.eFuture Then
                        dMargin = CDbl(mdtOrders.Rows(nRow).Item("Margin"))
                        If dMargin > 0 Then
                            nQty = CInt(Math.Floor(fPercentBP * dAccounttotal / 100 / dMargin))
                            mdtOrders.Rows(nRow).Item("Qty") = nQty
                            mdtOrders.Rows(nRow).Item("Net") = System.Math.Abs(nQty * dMargin)
                        End If
                    End If
                End If
            End If
        Next
        UpdateBPValue()
        Return dInvest
    End Function

    ''' <summary>
    ''' Fills four parallel arrays with the ticked rows in table order, symbols converted to native
    ''' form. With no ticked rows ReDim(-1) gives empty arrays.
    ''' </summary>
    Friend Sub GetTradesToClose(ByRef asSymbol() As String, ByRef asCountry() As String, ByRef asExchange() As String, ByRef anSymbolType() As ZenveLor.enuSymbolType)
        Dim nNumTrades As Integer
        Dim nRow As Integer

        nNumTrades = NumTrades()
        ReDim asSymbol(nNumTrades - 1)
        ReDim asCountry(nNumTrades - 1)
        ReDim asExchange(nNumTrades - 1)
        ReDim anSymbolType(nNumTrades - 1)

        ' Reused as the write index, so after the loop it again equals the ticked count that sized
        ' the arrays.
        nNumTrades = 0
        For nRow = 0 To mdtOrders.Rows.Count - 1
            If mdtOrders.Rows(nRow).Item("Trade") Then
                asSymbol(nNumTrades) = goGlobals.NativeSymbol(CStr(mdtOrders.Rows(nRow).Item("Symbol")))
                asCountry(nNumTrades) = CStr(mdtOrders.Rows(nRow).Item("Country"))
                asExchange(nNumTrades) = CStr(mdtOrders.Rows(nRow).Item("Exchange"))
                anSymbolType(nNumTrades) = CInt(mdtOrders.Rows(nRow).Item("SymbolType"))
                nNumTrades += 1
            End If
        Next nRow
    End Sub

    ''' <summary>
    ''' Counts rows whose Trade cell is True; this count drives the per-trade split in the sizing
    ''' methods and the array sizes in GetTradesToClose.
    ''' </summary>
    Private Function NumTrades() As Integer
        Dim nRow As Integer
        Dim nNumTrades As Integer = 0
        For nRow = 0 To mdtOrders.Rows.Count - 1
            If mdtOrders.Rows(nRow).Item("Trade") Then
                nNumTrades += 1
            End If
        Next nRow
        Return nNumTrades
    End Function
#End Region
End Class
