' Shows one account's open orders in a grid, with the legs of the selected multi-leg order in a
' child grid below it. Orders and legs live in two DataTables linked by account name and order
' token, each read through a filtered DataView the grids are bound to. The host must call
' Initialize first, then the add, update and remove methods, ChangeAccount to pick the account,
' and Terminate last. Buttons, menu items and double-clicks do no order work here; they raise
' events carrying the order number, account name or symbol details for the host to act on.
#Region "  Imports  "
Imports ZenveLor
Imports SyvaNo
Imports VelnoMex
#End Region

''' <summary>
''' Table-backed user control; every edit goes to the DataTables, and the bound grids pick up
''' changes through the views. Event handlers log exceptions through FilterNativeException and
''' LogError. The public Add, Update and Remove methods have no such catch, so their exceptions
''' reach the caller.
''' </summary>
Friend Class ctlOpenOrders
    Inherits ctlBase

#Region "  Constants  "
    Const INI_SECTION_SETTINGS As String = "OpenOrders Control Settings"
    Const INI_ITEM_OPEN_ORDERS_SORT As String = "Open Orders Sort"

    ''' <summary>
    ''' OLE colour values, converted with ColorTranslator.FromOle when rows are styled; STOP_COLOR
    ''' is used for both sell and sell-short rows.
    ''' </summary>
    Const STOP_COLOR As Integer = &HCF8F11
    Const BUY_COLOR As Integer = &H80FF80
#End Region

#Region "  Members  "
    ''' <summary>
    ''' Wrappers around tdbOpenOrders and tdbOpenOrdersLegs, created in InitializeGrid; the handlers
    ''' on this class use their SelectionChanged event and their SelectRow(-1) call.
    ''' </summary>
    Private WithEvents moGridOpenOrders As CGrid
    Private WithEvents moGridOrderLegs As CGrid
    ''' <summary>
    ''' Scroll bars of tdbOpenOrders, taken from its Controls collection at the end of Initialize;
    ''' they stay Nothing until then.
    ''' </summary>
    Private WithEvents moHScrollBar As System.Windows.Forms.HScrollBar
    Private WithEvents moVScrollBar As System.Windows.Forms.VScrollBar
    ''' <summary>
    ''' Tables hold every order and leg loaded so far; the views hold the current account filter,
    ''' and for legs also the selected order's token.
    ''' </summary>
    Private mdtOpenOrders As System.Data.DataTable
    ''' <summary>
    ''' Bound to tdbOpenOrders, so a row index from the grid's SelectedRows or from a grid event
    ''' indexes this view, not the table.
    ''' </summary>
    Private mdvOpenOrders As System.Data.DataView
    Private mdtOrderLegs As System.Data.DataTable
    Private mdvOrderLegs As System.Data.DataView
    ''' <summary>
    ''' Account last passed to ChangeAccount; it is sent with OnPlaceOrder and
    ''' OnCancelAllOrdersByAcct.
    ''' </summary>
    Private msAccountName As String
    ''' <summary>
    ''' Set once in Initialize; when True the edit button and the edit menu item are kept hidden or
    ''' disabled.
    ''' </summary>
    Private mbLiveBroker As Boolean

    ''' <summary>
    ''' Last vertical scroll position the user chose, restored after rows are added, updated or
    ''' removed.
    ''' </summary>
    Private mnVScrollValue As Integer
#End Region

#Region "  Interface Events  "
    ''' <summary>
    ''' Events the host handles to carry out the requested action; this control changes no order
    ''' itself.
    ''' </summary>
    Friend Event OnCancelOrder(ByVal sOrderNumber As String)
    Friend Event OnEditOrder(ByVal sOrderNumber As String)
    Friend Event OnPlaceOrder(ByVal sAccountName As String)
    Friend Event OnCancelAllOrdersByAcct(ByVal sAccountName As String)
    Friend Event OnChartSymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, _
                               ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
#End Region

#Region "  Constructor / Destructor  "
    Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub
#End Region

#Region "  Translation  "
    ''' <summary>
    ''' Applies TL translations to the button captions and to the grid tooltip.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        cmdPlaceOrder.Text = TL("&Place Order")
        cmdEditOrder.Text = TL("&Edit Order")
        cmdCancelOrder.Text = TL("&Cancel Order")

        ttMain.SetToolTip(tdbOpenOrders, TL("Open Orders"))
    End Sub
#End Region

#Region "  Event Handlers  "
    ''' <summary>
    ''' Shared by the button and the context-menu item. Only the first selected row is used, even if
    ''' more than one is selected.
    ''' </summary>
    Private Sub cmdCancelOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOrdersCancel.Click, cmdCancelOrder.Click

        Dim sError As String = String.Empty

        Try
            Dim nRow As Integer
            Dim sOrderNumber As String

            If tdbOpenOrders.SelectedRows.Count > 0 Then
                nRow = tdbOpenOrders.SelectedRows(0)
                ' A selection index past the end of the filtered view does nothing, with no
                ' message.
                If mdvOpenOrders.Count > nRow Then
                    sOrderNumber = CStr(mdvOpenOrders(nRow).Item("Order Number"))
                    RaiseEvent OnCancelOrder(sOrderNumber)
                End If
            Else
                MsgBox(TL("Select an order to cancel."), MsgBoxStyle.Information, TL("Cancel Order"))
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Raises the place-order request for the current account; no grid selection is needed.
    ''' </summary>
    Private Sub cmdPlaceOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOrdersPlace.Click, cmdPlaceOrder.Click

        Dim sError As String = String.Empty

        Try
            RaiseEvent OnPlaceOrder(msAccountName)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Editing is handed to the host unless the broker manager's AccountTradedIntoElite check is
    ''' True for the row's account. In that case a warning is shown instead, and its text depends on
    ''' whether the order's event is enuOrderLive.
    ''' </summary>
    Private Sub cmdEditOrder_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOrdersEdit.Click, cmdEditOrder.Click

        Dim sError As String = String.Empty

        Try
            Dim nRow As Integer
            Dim sOrderNumber As String
            Dim nOrderEvent As IOrder.enuOrderEvent

            If tdbOpenOrders.SelectedRows.Count > 0 Then
                nRow = tdbOpenOrders.SelectedRows(0)
                sOrderNumber = CStr(mdvOpenOrders(nRow).Item("Order Number"))
                If Not goBrokerManager.AccountTradedIntoElite(mdvOpenOrders(nRow).Item("Account Name")) Then
                    RaiseEvent OnEditOrder(sOrderNumber)
                Else
                    ' Order Event is stored as Int16 and cast back to the enum here to pick the
                    ' message.
                    nOrderEvent = CType(mdvOpenOrders(nRow).Item("Order Event"), IOrder.enuOrderEvent)
                    If nOrderEvent = IOrder.enuOrderEvent.enuOrderLive Then
                        MessageBox.Show(TL("Live orders that have been sent to Elite can't be edited." & ControlChars.NewLine & _
                                                 "You you wish to change the order, cancel this order and place a new order."), TL("Can't Edit Elite Order"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        MessageBox.Show(TL("Orders that have been sent to Elite can't be edited."), TL("Can't Edit Elite Order"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            Else
                MsgBox(TL("Select an order to edit."), MsgBoxStyle.Information, TL("Edit Order"))
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Raises a cancel-all request for msAccountName; the menu shows this item only when the
    ''' filtered view has rows.
    ''' </summary>
    Private Sub mnuOrdersCancelAllByAcct_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOrdersCancelAllByAcct.Click

        Dim sError As String = String.Empty

        Try
            RaiseEvent OnCancelAllOrdersByAcct(msAccountName)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Copies the first selected order's number to the clipboard as plain text.
    ''' </summary>
    Private Sub mnuCopyOrderNumber_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCopyOrderNumber.Click

        Dim sError As String = String.Empty

        Try
            Dim nRow As Integer
            Dim sOrderNumber As String

            If tdbOpenOrders.SelectedRows.Count > 0 Then
                nRow = tdbOpenOrders.SelectedRows(0)
                sOrderNumber = CStr(mdvOpenOrders(nRow).Item("Order Number"))
                ' Clearing first leaves only the string format on the clipboard.
                Clipboard.Clear()
                Clipboard.SetData(DataFormats.StringFormat, sOrderNumber)
            Else
                MsgBox(TL("Select an order to copy order number to clipboard."), MsgBoxStyle.Information, TL("Edit Order"))
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
#End Region

#Region "  Grid  "
    ''' <summary>
    ''' Keeps the buttons in step with the selection, then narrows the legs view to the selected
    ''' order. This is what makes the child grid show only that order's legs.
    ''' </summary>
    Private Sub moGridOpenOrders_SelectionChanged() Handles moGridOpenOrders.SelectionChanged

        Dim sError As String = String.Empty

        Try
            Dim nRow As Integer
            Dim oDRV As DataRowView

            ' Edit needs both a selection and a non-live broker; Cancel needs only a selection.
            cmdEditOrder.Enabled = (tdbOpenOrders.SelectedRows.Count <> 0) And Not mbLiveBroker
            cmdCancelOrder.Enabled = (tdbOpenOrders.SelectedRows.Count <> 0)

            If tdbOpenOrders.SelectedRows.Count <= 0 Then Exit Sub

            nRow = tdbOpenOrders.SelectedRows(0)
            If nRow < 0 Or nRow >= mdvOpenOrders.Count Then Exit Sub

            oDRV = mdvOpenOrders(nRow)
            ' The legs filter matches on both account and token, so legs of another account with
            ' the same token are never shown. SQLFixup is applied to each value placed inside the
            ' quotes.
            mdvOrderLegs.RowFilter = "[Account Name] = '" & SQLFixup(oDRV("Account Name")) & "' AND " & _
                "[Order Token] = '" & SQLFixup(oDRV("Order Token")) & "'"

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' On right-click, sets which context-menu items are visible and shows the menu at the mouse
    ''' position.
    ''' </summary>
    Private Sub tdbOpenOrders_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbOpenOrders.MouseUp

        Dim sError As String = String.Empty

        Try

            If e.Button = Windows.Forms.MouseButtons.Right Then
                mnuOrdersCancel.Visible = (tdbOpenOrders.SelectedRows.Count > 0)
                mnuOrdersEdit.Visible = (tdbOpenOrders.SelectedRows.Count > 0) And Not mbLiveBroker
                mnuCopyOrderNumber.Visible = (tdbOpenOrders.SelectedRows.Count > 0)
                ' The separator and cancel-all item depend on the filtered view having rows, not
                ' on a selection.
                mnuSeparator.Visible = (mdvOpenOrders.Count <> 0)
                mnuOrdersCancelAllByAcct.Visible = (mdvOpenOrders.Count <> 0)
                mnuOrders.Show(tdbOpenOrders, New Point(e.X, e.Y))
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try

    End Sub
    ''' <summary>
    ''' With AllowSort off, a header click does not re-sort; it only clears the selection.
    ''' </summary>
    Private Sub tdbOpenOrders_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOpenOrders.HeadClick

        Dim sError As String = String.Empty

        Try
            moGridOpenOrders.SelectRow(-1)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try

    End Sub
    ''' <summary>
    ''' Colours each order row. A multi-leg order is always yellow, whatever its action. Otherwise
    ''' the colour follows Order Action, and actions outside the four cases keep the default style.
    ''' </summary>
    Private Sub tdbOpenOrders_FetchRowStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) Handles tdbOpenOrders.FetchRowStyle

        Dim sError As String = String.Empty

        Try

            If e.Row < 0 Or e.Row >= mdvOpenOrders.Count Then Exit Sub

            Dim nOrderAction As IOrder.enuOrderAction

            If CType(mdvOpenOrders(e.Row).Item("MultiLeg"), Boolean) Then
                e.CellStyle.BackColor = Color.Yellow
            Else
                nOrderAction = mdvOpenOrders(e.Row).Item("Order Action")
                ' Order Action is stored as Int16 and converted to the enum on assignment.
                Select Case nOrderAction
                    Case IOrder.enuOrderAction.enuBuy
                        e.CellStyle.BackColor = ColorTranslator.FromOle(BUY_COLOR)
                    Case IOrder.enuOrderAction.enuSellShort
                        e.CellStyle.BackColor = ColorTranslator.FromOle(STOP_COLOR)
                    Case IOrder.enuOrderAction.enuSell
                        e.CellStyle.BackColor = ColorTranslator.FromOle(STOP_COLOR)
                    Case IOrder.enuOrderAction.enuCover
                        e.CellStyle.BackColor = Color.Tomato
                End Select
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Same colour rules as the order rows, without the multi-leg case, read from the filtered legs
    ''' view.
    ''' </summary>
    Private Sub tdbOpenOrdersLegs_FetchRowStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) Handles tdbOpenOrdersLegs.FetchRowStyle

        Dim sError As String = String.Empty

        Try
            If e.Row < 0 Or e.Row >= mdvOrderLegs.Count Then Exit Sub
            Dim nOrderAction As IOrder.enuOrderAction
            nOrderAction = mdvOrderLegs(e.Row).Item("Order Action")
            Select Case nOrderAction
                Case IOrder.enuOrderAction.enuBuy
                    e.CellStyle.BackColor = ColorTranslator.FromOle(BUY_COLOR)
                Case IOrder.enuOrderAction.enuSellShort
                    e.CellStyle.BackColor = ColorTranslator.FromOle(STOP_COLOR)
                Case IOrder.enuOrderAction.enuSell
                    e.CellStyle.BackColor = ColorTranslator.FromOle(STOP_COLOR)
                Case IOrder.enuOrderAction.enuCover
                    e.CellStyle.BackColor = Color.Tomato
            End Select

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' The grid raises FormatText for columns whose NumberFormat is "FormatText Event" (set in
    ''' InitializeGrid). Stored Int16 codes are turned into text here, and prices are rounded by
    ''' symbol type. Column names are compared ignoring case.
    ''' </summary>
    Private Sub tdbOpenOrders_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOpenOrders.FormatText

        Dim sError As String = String.Empty

        Try
            Dim nOrderEvent As IOrder.enuOrderEvent
            Dim nOrderAction As IOrder.enuOrderAction
            Dim nTimeInForce As IOrder.enuTimeInForce
            Dim nOrderType As IOrder.enuOrderType
            Dim nSymbolType As enuSymbolType
            Dim dtDate As Date
            Dim dPrice As Double
            Dim sDataField As String

            sDataField = e.Column.DataField
            If e.Row < 0 Or e.Row >= mdvOpenOrders.Count Then Exit Sub

            ' Each enum column is cast back from its stored Int16 and passed to the matching
            ' COrderUtils ...ToString helper.
            If StrComp(sDataField, "Order Event", vbTextCompare) = 0 Then
                nOrderEvent = mdvOpenOrders(e.Row).Item(sDataField)
                e.Value = COrderUtils.OrderEventToString(nOrderEvent)
            ElseIf StrComp(sDataField, "Order TIF", vbTextCompare) = 0 Then
                nTimeInForce = mdvOpenOrders(e.Row).Item(sDataField)
                e.Value = COrderUtils.OrderTIFToString(nTimeInForce)
            ElseIf StrComp(sDataField, "Order Action", vbTextCompare) = 0 Then
                ' Multi-leg orders show "Multi-Leg" in place of a single action, because each leg
                ' has its own action in the child grid.
                If CType(mdvOpenOrders(e.Row).Item("MultiLeg"), Boolean) Then
                    e.Value = "Multi-Leg"
                Else
                    nOrderAction = mdvOpenOrders(e.Row).Item(sDataField)
                    e.Value = COrderUtils.OrderActionToString(nOrderAction)
                End If
            ElseIf StrComp(sDataField, "Order Type", vbTextCompare) = 0 Then
                nOrderType = mdvOpenOrders(e.Row).Item(sDataField)
                e.Value = COrderUtils.OrderTypeToString(nOrderType)
            ElseIf StrComp(sDataField, "Date", vbTextCompare) = 0 Then
                dtDate = mdvOpenOrders(e.Row).Item(sDataField)
                ' When hour, minute and second are all zero, only the Date part is shown. Any
                ' other time leaves e.Value as the grid formatted it.
                If (Hour(dtDate).CompareTo(0) = 0 And Minute(dtDate).CompareTo(0) = 0 And Second(dtDate).CompareTo(0) = 0) Then
                    e.Value = dtDate.Date
                End If
            ElseIf StrComp(sDataField, "Last Price", vbTextCompare) = 0 Or StrComp(sDataField, "Limit Price", vbTextCompare) = 0 Or StrComp(sDataField, "Stop Price", vbTextCompare) = 0 Then
                nSymbolType = CType(mdvOpenOrders(e.Row).Item("SymbolType"), enuSymbolType)
                dPrice = CDbl(mdvOpenOrders(e.Row).Item(sDataField))
                'Price precision based on security type
                If nSymbolType = enuSymbolType.enuCorp Or nSymbolType = enuSymbolType.enuMuni Then
                    e.Value = COrderUtils.RoundPrice(dPrice, 0.00001).ToString
                Else
                    e.Value = COrderUtils.RoundPrice(dPrice, 0.0001).ToString
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Formats the legs grid: text for the action, and the same symbol-type rounding for Last
    ''' Price.
    ''' </summary>
    Private Sub tdbOpenOrdersLegs_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOpenOrdersLegs.FormatText

        Dim sError As String = String.Empty

        Try
            Dim nOrderAction As IOrder.enuOrderAction
            Dim nSymbolType As enuSymbolType
            Dim dPrice As Double
            Dim sDataField As String

            sDataField = e.Column.DataField
            If e.Row < 0 Or e.Row >= mdvOrderLegs.Count Then Exit Sub
            If StrComp(sDataField, "Order Action", vbTextCompare) = 0 Then
                nOrderAction = mdvOrderLegs(e.Row).Item(sDataField)
                e.Value = COrderUtils.OrderActionToString(nOrderAction)
            ElseIf StrComp(sDataField, "Last Price", vbTextCompare) = 0 Then
                nSymbolType = CType(mdvOrderLegs(e.Row).Item("SymbolType"), enuSymbolType)
                dPrice = CDbl(mdvOrderLegs(e.Row).Item(sDataField))
                'Price precision based on security type
                If nSymbolType = enuSymbolType.enuCorp Or nSymbolType = enuSymbolType.enuMuni Then
                    e.Value = COrderUtils.RoundPrice(dPrice, 0.00001).ToString
                Else
                    e.Value = COrderUtils.RoundPrice(dPrice, 0.0001).ToString
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Double-click asks the host to chart the first selected order's symbol, using its account,
    ''' country, exchange and symbol type.
    ''' </summary>
    Private Sub tdbOpenOrders_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbOpenOrders.DoubleClick

        Dim sError As String = String.Empty

        Try
            Dim sSymbol As String
            Dim sCountry As String
            Dim sExchange As String
            Dim sAccountName As String
            Dim nRow As Integer
            Dim nSymbolType As enuSymbolType

            If tdbOpenOrders.SelectedRows.Count <= 0 Then Exit Sub

            nRow = tdbOpenOrders.SelectedRows(0)
            If nRow < 0 Or nRow >= mdvOpenOrders.Count Then Exit Sub

            sAccountName = CStr(mdvOpenOrders(nRow).Item("Account Name"))
            sSymbol = CStr(mdvOpenOrders(nRow).Item("Symbol"))
            sCountry = CStr(mdvOpenOrders(nRow).Item("Country"))
            sExchange = CStr(mdvOpenOrders(nRow).Item("Exchange"))
            nSymbolType = CType(mdvOpenOrders(nRow).Item("SymbolType"), enuSymbolType)

            RaiseEvent OnChartSymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Saves the user's vertical position so that add, update and remove can put it back after the
    ''' grid redraws.
    ''' </summary>
    Private Sub moVScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moVScrollBar.Scroll

        Dim sError As String = String.Empty

        Try
            mnVScrollValue = moVScrollBar.Value

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    ''' <summary>
    ''' Keeps the horizontal position in mnHScrollValue; the shown methods restore only the vertical
    ''' one.
    ''' </summary>
    Private Sub moHScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moHScrollBar.Scroll

        Dim sError As String = String.Empty

        Try
            mnHScrollValue = moHScrollBar.Value

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sError, True)

        End Try
    End Sub
    Private mnHScrollValue As Integer
#End Region

#Region "  Methods  "
    ''' <summary>
    ''' Must run before any other method. It builds the tables, then the views over them, then the
    ''' grids bound to those views, in that order, because each step uses what the one before
    ''' created.
    ''' </summary>
    Friend Sub Initialize(ByVal oINI As CIni, ByVal bLiveBroker As Boolean)

        mbLiveBroker = bLiveBroker

        InitializeDataTable()

        ' The open-orders view sorts by Date, then by Order Number, both ascending, so new rows
        ' fall into date order in the grid.
        mdvOpenOrders = New DataView(mdtOpenOrders)
        mdvOpenOrders.Sort = "[Date], [Order Number] Asc"
        mdvOrderLegs = New DataView(mdtOrderLegs)

        InitializeGrid(oINI)

        ' With the Edit button hidden, Cancel moves into its slot so no gap is left at the top
        ' right. The broker alone decides whether Edit shows; the selection only enables it.
        ' Visible reads False until the window is shown, so the broker is tested here.
        cmdEditOrder.Enabled = (tdbOpenOrders.SelectedRows.Count <> 0) And Not mbLiveBroker
        cmdEditOrder.Visible = Not mbLiveBroker
        If mbLiveBroker Then
            cmdCancelOrder.Location = cmdEditOrder.Location
        End If
        cmdCancelOrder.Enabled = (tdbOpenOrders.SelectedRows.Count <> 0)

        ' The scroll bars are the first two child controls of the grid. AddOpenOrder,
        ' UpdateOpenOrder and the remove methods read moVScrollBar, so they need this step first.
        moVScrollBar = tdbOpenOrders.Controls(0)
        moHScrollBar = tdbOpenOrders.Controls(1)

    End Sub
    ''' <summary>
    ''' Defines the two table schemas. Enum fields are stored as Int16 and cast back when rows are
    ''' formatted or styled.
    ''' </summary>
    Private Sub InitializeDataTable()
        Dim oPK(0) As DataColumn

        mdtOpenOrders = New DataTable("OpenOrders")
        mdtOpenOrders.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Order Number", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Order Token", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Country", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("Exchange", Type.GetType("System.String"))
        mdtOpenOrders.Columns.Add("SymbolType", Type.GetType("System.Int16"))
        mdtOpenOrders.Columns.Add("Date", Type.GetType("System.DateTime"))
        mdtOpenOrders.Columns.Add("Quantity", Type.GetType("System.Single"))
        mdtOpenOrders.Columns.Add("Order Action", Type.GetType("System.Int16"))
        mdtOpenOrders.Columns.Add("Order Type", Type.GetType("System.Int16"))
        mdtOpenOrders.Columns.Add("Order Event", Type.GetType("System.Int16"))
        mdtOpenOrders.Columns.Add("Order TIF", Type.GetType("System.Int16"))
        mdtOpenOrders.Columns.Add("Last Price", Type.GetType("System.Double"))
        mdtOpenOrders.Columns.Add("Limit Price", Type.GetType("System.Double"))
        mdtOpenOrders.Columns.Add("Stop Price", Type.GetType("System.Double"))
        mdtOpenOrders.Columns.Add("MultiLeg", Type.GetType("System.Boolean"))
        ' Order Token is the key, so two orders with the same token cannot both be added;
        ' DataTable throws a ConstraintException on the second.
        oPK(0) = mdtOpenOrders.Columns("Order Token")
        mdtOpenOrders.PrimaryKey = oPK

        mdtOrderLegs = New DataTable("OrderLegs")
        mdtOrderLegs.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtOrderLegs.Columns.Add("Order Token", Type.GetType("System.String"))
        mdtOrderLegs.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtOrderLegs.Columns.Add("SymbolType", Type.GetType("System.Int16"))
        mdtOrderLegs.Columns.Add("Quantity", Type.GetType("System.Single"))
        mdtOrderLegs.Columns.Add("Order Action", Type.GetType("System.Int16"))
        mdtOrderLegs.Columns.Add("Last Price", Type.GetType("System.Double"))
        ' Legs are keyed by token plus symbol, so one order cannot have two legs with the same
        ' symbol.
        ReDim oPK(1)
        oPK(0) = mdtOrderLegs.Columns("Order Token")
        oPK(1) = mdtOrderLegs.Columns("Symbol")
        mdtOrderLegs.PrimaryKey = oPK

    End Sub
    ''' <summary>
    ''' Sets up both grids: default widths merged with saved INI layout, selection wrappers, hidden
    ''' key columns, FormatText routing and row styling, and finally data binding.
    ''' </summary>
    Private Sub InitializeGrid(ByVal oINI As CIni)
        Dim anWidths() As Integer
        Dim anLegWidths() As Integer

        ' Indexes 0 to 17 give the default widths handed to CGrid.LoadGrid for the orders grid.
        ReDim anWidths(17)
        anWidths(0) = 130   ' Account Name
        anWidths(1) = 130   ' Order Number
        anWidths(2) = 130   ' Order Token
        anWidths(3) = 65    ' Symbol
        anWidths(4) = 65    ' Country
        anWidths(5) = 65    ' Exchange
        anWidths(6) = 65    ' SymbolType
        anWidths(7) = 65    ' Sort Date
        anWidths(8) = 65    ' Quantity
        anWidths(9) = 120    ' Order Action
        anWidths(10) = 80    ' Order Type
        anWidths(11) = 95    ' Order Event
        anWidths(12) = 95      ' Order TIF
        anWidths(13) = 70   ' Last Price
        anWidths(14) = 70   ' Limit Price
        anWidths(15) = 70   ' Stop Price
        anWidths(16) = 70
        anWidths(17) = 0

        ' Seven default widths, indexes 0 to 6, for the legs grid.
        ReDim anLegWidths(6)
        anLegWidths(0) = 130   ' Account Name
        anLegWidths(1) = 130
        anLegWidths(2) = 130
        anLegWidths(3) = 65
        anLegWidths(4) = 65
        anLegWidths(5) = 80
        anLegWidths(6) = 80

        CGrid.InitGrid(tdbOpenOrders)
        CGrid.InitGrid(tdbOpenOrdersLegs)

        ' LoadGrid receives the INI as well as the defaults, and Terminate saves layouts back
        ' through SaveGrid.
        CGrid.LoadGrid(oINI, tdbOpenOrders, anWidths)
        CGrid.LoadGrid(oINI, tdbOpenOrdersLegs, anLegWidths)

        ' The wrappers are created after the layout is loaded; moGridOpenOrders raises the
        ' SelectionChanged event handled above.
        moGridOpenOrders = New CGrid(tdbOpenOrders, CGrid.enuMultiSelect.enuMultiSelectExtended, True)
        moGridOrderLegs = New CGrid(tdbOpenOrdersLegs, CGrid.enuMultiSelect.enuMultiSelectExtended, True)

        moGridOpenOrders.PageOneRow = True
        moGridOrderLegs.PageOneRow = True

        tdbOpenOrders.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbOpenOrdersLegs.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee

        tdbOpenOrders.AllowColSelect = False
        tdbOpenOrdersLegs.AllowColSelect = False

        ' Account, order number, country, exchange, symbol type and the multi-leg flag stay in the
        ' data for handlers and filters but are hidden from view.
        tdbOpenOrders.Splits(0).DisplayColumns("Account Name").Visible = False
        tdbOpenOrders.Splits(0).DisplayColumns("Order Number").Visible = False
        tdbOpenOrders.Splits(0).DisplayColumns("Country").Visible = False
        tdbOpenOrders.Splits(0).DisplayColumns("Exchange").Visible = False
        tdbOpenOrders.Splits(0).DisplayColumns("SymbolType").Visible = False
        tdbOpenOrders.Splits(0).DisplayColumns("MultiLeg").Visible = False

        tdbOpenOrdersLegs.Splits(0).DisplayColumns("Account Name").Visible = False
        tdbOpenOrdersLegs.Splits(0).DisplayColumns("Order Token").Visible = False
        tdbOpenOrdersLegs.Splits(0).DisplayColumns("SymbolType").Visible = False


        tdbOpenOrders.Splits(0).AllowColMove = False
        tdbOpenOrdersLegs.Splits(0).AllowColMove = False

        ' Routes these columns to the FormatText handlers, which display the Int16 codes as text
        ' and round the prices.
        tdbOpenOrders.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenOrders.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenOrders.Splits(0).DisplayColumns("Order Event").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenOrders.Splits(0).DisplayColumns("Order TIF").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenOrders.Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenOrders.Splits(0).DisplayColumns("Limit Price").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenOrders.Splits(0).DisplayColumns("Stop Price").DataColumn.NumberFormat = "FormatText Event"

        tdbOpenOrdersLegs.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenOrdersLegs.Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "FormatText Event"

        tdbOpenOrders.FetchRowStyles = True
        tdbOpenOrdersLegs.FetchRowStyles = True

        ' Grid sorting is off so row order always matches the view's Date and Order Number sort,
        ' keeping SelectedRows indexes in line with mdvOpenOrders.
        tdbOpenOrders.AllowSort = False
        tdbOpenOrdersLegs.AllowSort = False
        tdbOpenOrders.SetDataBinding(mdvOpenOrders, "", True)
        ' Makes the legs grid the child of the orders grid; RemoveOpenOrder collapses it through
        ' CollapseChild.
        tdbOpenOrders.ChildGrid = tdbOpenOrdersLegs
        tdbOpenOrdersLegs.SetDataBinding(mdvOrderLegs, "", True)

    End Sub
    ''' <summary>
    ''' Saves both grid layouts to the INI before disposing the tables and views. After this, any
    ''' method that touches the tables or views would hit Nothing.
    ''' </summary>
    Friend Sub Terminate(ByVal oINI As CIni)

        CGrid.SaveGrid(oINI, tdbOpenOrders)
        CGrid.SaveGrid(oINI, tdbOpenOrdersLegs)
        mdtOpenOrders.Dispose()
        mdvOpenOrders.Dispose()
        mdtOrderLegs.Dispose()
        mdvOrderLegs.Dispose()
        mdtOpenOrders = Nothing
        mdvOpenOrders = Nothing
        moGridOpenOrders = Nothing
        mdtOrderLegs = Nothing
        mdvOrderLegs = Nothing
        moGridOrderLegs = Nothing

    End Sub
    ''' <summary>
    ''' Bulk load: each order and each of its legs is appended with no prior removal. A token
    ''' already in the table makes the key constraint throw, and the scroll position is not
    ''' restored.
    ''' </summary>
    Friend Sub AddOpenOrders(ByVal colOpenOrders As IOrderCollection)
        Dim oOrder As IOrder
        Dim oRow As DataRow
        Dim oLegRow As DataRow
        Dim oMultiLeg As IMultiLeg

        For Each oOrder In colOpenOrders.Orders
            oRow = mdtOpenOrders.NewRow
            oRow.Item("Account Name") = oOrder.AccountName
            oRow.Item("Order Number") = oOrder.OrderNumber
            oRow.Item("Order Token") = oOrder.Token
            oRow.Item("Symbol") = oOrder.Symbol
            oRow.Item("Country") = oOrder.Country
            oRow.Item("Exchange") = oOrder.Exchange
            oRow.Item("SymbolType") = oOrder.SymbolType
            oRow.Item("Date") = oOrder.OrderDate
            oRow.Item("Order Action") = oOrder.OrderAction
            oRow.Item("Order Type") = oOrder.OrderType
            oRow.Item("Order Event") = oOrder.OrderEvent
            oRow.Item("Order TIF") = oOrder.TimeInForce
            oRow.Item("Quantity") = oOrder.Quantity
            oRow.Item("Last Price") = oOrder.LastPrice
            oRow.Item("Limit Price") = oOrder.LimitPrice
            oRow.Item("Stop Price") = oOrder.StopPrice
            oRow.Item("MultiLeg") = oOrder.MultiLeg
            mdtOpenOrders.Rows.Add(oRow)
            ' Legs are added for every item in MultiLegs here, without checking the MultiLeg flag
            ' as AddOrderLegs does.
            For Each oMultiLeg In oOrder.MultiLegs
                oLegRow = mdtOrderLegs.NewRow
                oLegRow.Item("Account Name") = oOrder.AccountName
                oLegRow.Item("Order Token") = oOrder.Token
                oLegRow.Item("Symbol") = oMultiLeg.Symbol
                oLegRow.Item("SymbolType") = oMultiLeg.SymbolType
                oLegRow.Item("Order Action") = oMultiLeg.OrderAction
                oLegRow.Item("Quantity") = oMultiLeg.Quantity
                oLegRow.Item("Last Price") = oMultiLeg.LastPrice
                mdtOrderLegs.Rows.Add(oLegRow)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Adds or replaces a single order, then rebuilds its legs.
    ''' </summary>
    Friend Sub AddOpenOrder(ByVal oOrder As IOrder)
        Dim oRow As DataRow
        ' Removing any existing row with this token first means that adding the same token twice
        ' replaces the row instead of breaking the primary key.
        RemoveOpenOrder(oOrder)

        oRow = mdtOpenOrders.NewRow
        oRow.Item("Account Name") = oOrder.AccountName
        oRow.Item("Order Number") = oOrder.OrderNumber
        oRow.Item("Order Token") = oOrder.Token
        oRow.Item("Symbol") = oOrder.Symbol
        oRow.Item("Country") = oOrder.Country
        oRow.Item("Exchange") = oOrder.Exchange
        oRow.Item("SymbolType") = oOrder.SymbolType
        oRow.Item("Date") = oOrder.OrderDate
        oRow.Item("Order Action") = oOrder.OrderAction
        oRow.Item("Order Type") = oOrder.OrderType
        oRow.Item("Order Event") = oOrder.OrderEvent
        oRow.Item("Order TIF") = oOrder.TimeInForce
        oRow.Item("Quantity") = oOrder.Quantity
        oRow.Item("Last Price") = oOrder.LastPrice
        oRow.Item("Limit Price") = oOrder.LimitPrice
        oRow.Item("Stop Price") = oOrder.StopPrice
        oRow.Item("MultiLeg") = oOrder.MultiLeg

        ' Layout is suspended around the insert, and the saved scroll position is put back in the
        ' Finally block. The range check keeps the Value assignment inside Minimum..Maximum, which
        ' may have shrunk.
        tdbOpenOrders.SuspendLayout()
        Try
            mdtOpenOrders.Rows.Add(oRow)
        Finally
            If mnVScrollValue >= moVScrollBar.Minimum AndAlso mnVScrollValue <= moVScrollBar.Maximum Then
                moVScrollBar.Value = mnVScrollValue
            End If
            tdbOpenOrders.ResumeLayout()
        End Try

        AddOrderLegs(oOrder)

    End Sub
    ''' <summary>
    ''' Updates an order already shown, found by token. An unknown token does nothing; it does not
    ''' add a row.
    ''' </summary>
    Friend Sub UpdateOpenOrder(ByVal oOrder As IOrder)
        Dim oDV As DataView
        ' A separate view is used so the lookup does not change the account filter on
        ' mdvOpenOrders that the grid is bound to.
        oDV = New DataView(mdtOpenOrders)

        oDV.RowFilter = "[Order Token] = '" & SQLFixup(oOrder.Token) & "'"

        ' Account, token, symbol, country, exchange and symbol type are not rewritten; only the
        ' fields below change.
        If oDV.Count > 0 Then
            tdbOpenOrders.SuspendLayout()
            Try
                oDV(0).Item("Date") = oOrder.OrderDate
                oDV(0).Item("Order Number") = oOrder.OrderNumber
                oDV(0).Item("Order Action") = oOrder.OrderAction
                oDV(0).Item("Order Type") = oOrder.OrderType
                oDV(0).Item("Order Event") = oOrder.OrderEvent
                oDV(0).Item("Order TIF") = oOrder.TimeInForce
                oDV(0).Item("Quantity") = oOrder.Quantity
                oDV(0).Item("Last Price") = oOrder.LastPrice
                oDV(0).Item("Limit Price") = oOrder.LimitPrice
                oDV(0).Item("Stop Price") = oOrder.StopPrice
                oDV(0).Item("MultiLeg") = oOrder.MultiLeg
            Finally
                If mnVScrollValue >= moVScrollBar.Minimum AndAlso mnVScrollValue <= moVScrollBar.Maximum Then
                    moVScrollBar.Value = mnVScrollValue
                End If
                tdbOpenOrders.ResumeLayout()
            End Try
            ' Legs are rebuilt as well, since the update may add, drop or change them.
            AddOrderLegs(oOrder)
        End If

    End Sub
    ''' <summary>
    ''' Deletes the order with this token from both tables, using temporary views so the grid's
    ''' filters are left as they are.
    ''' </summary>
    Friend Sub RemoveOpenOrder(ByVal oOrder As IOrder)
        Dim oOpenOrdersDV As New DataView(mdtOpenOrders)
        Dim oOrderLegsDV As New DataView(mdtOrderLegs)

        oOpenOrdersDV.RowFilter = "[Order Token] = '" & SQLFixup(oOrder.Token) & "'"
        oOrderLegsDV.RowFilter = oOpenOrdersDV.RowFilter

        ' If the child grid is visible and the legs view's filter text equals this token filter,
        ' ignoring case, the child is collapsed before rows are deleted.
        If tdbOpenOrders.ChildGrid.Visible AndAlso StrComp(mdvOrderLegs.RowFilter, oOrderLegsDV.RowFilter, vbTextCompare) = 0 Then
            tdbOpenOrders.CollapseChild()
        End If

        If oOpenOrdersDV.Count > 0 Then
            tdbOpenOrders.SuspendLayout()
            Try
                ' AcceptChanges after Delete removes the row from the table for good, rather than
                ' leaving it marked deleted.
                If oOpenOrdersDV.Count > 0 Then oOpenOrdersDV.Delete(0)
                mdtOpenOrders.AcceptChanges()
            Finally
                If mnVScrollValue >= moVScrollBar.Minimum AndAlso mnVScrollValue <= moVScrollBar.Maximum Then
                    moVScrollBar.Value = mnVScrollValue
                End If
                tdbOpenOrders.ResumeLayout()
            End Try
        End If

        If oOrderLegsDV.Count > 0 Then
            tdbOpenOrdersLegs.SuspendLayout()
            Try
                ' Delete drops the row from the filtered view, so Count falls each pass and the
                ' loop ends when no leg with this token is left.
                While oOrderLegsDV.Count > 0
                    oOrderLegsDV.Delete(0)
                End While
            Finally
                tdbOpenOrdersLegs.ResumeLayout()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Removes every order and leg of one account, by the same delete-until-empty method as
    ''' RemoveOpenOrder.
    ''' </summary>
    Friend Sub RemoveByAccount(ByVal sAccountName As String)
        Dim oOpenOrdersDV As New DataView(mdtOpenOrders)
        Dim oOrderLegsDV As New DataView(mdtOrderLegs)

        ' The legs table has an Account Name column too, so the same filter string works on both
        ' views.
        oOpenOrdersDV.RowFilter = "[Account Name] = '" & SQLFixup(sAccountName) & "'"
        oOrderLegsDV.RowFilter = oOpenOrdersDV.RowFilter

        If oOpenOrdersDV.Count > 0 Then
            tdbOpenOrders.SuspendLayout()
            Try
                While oOpenOrdersDV.Count > 0
                    oOpenOrdersDV.Delete(0)
                End While
                mdtOpenOrders.AcceptChanges()
            Finally
                If mnVScrollValue >= moVScrollBar.Minimum AndAlso mnVScrollValue <= moVScrollBar.Maximum Then
                    moVScrollBar.Value = mnVScrollValue
                End If
                tdbOpenOrders.ResumeLayout()
            End Try
        End If

        If oOrderLegsDV.Count > 0 Then
            tdbOpenOrdersLegs.SuspendLayout()
            Try
                While oOrderLegsDV.Count > 0
                    oOrderLegsDV.Delete(0)
                End While
            Finally
                tdbOpenOrdersLegs.ResumeLayout()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Replaces an order's legs: it deletes all leg rows for its account and token, then re-adds
    ''' the current ones if the order is multi-leg.
    ''' </summary>
    Private Sub AddOrderLegs(ByVal oOrder As IOrder)
        Dim oLegDV As DataView
        Dim oMultiLeg As IMultiLeg
        Dim oRow As DataRow

        oLegDV = New DataView(mdtOrderLegs)
        With oLegDV
            ' Deleting first keeps the token plus symbol key unique when the same legs are added
            ' again.
            .RowFilter = "[Account Name] = '" & SQLFixup(oOrder.AccountName) & "' AND " & _
                "[Order Token] = '" & SQLFixup(oOrder.Token) & "'"
        End With

        If oLegDV.Count > 0 Then
            tdbOpenOrdersLegs.SuspendLayout()
            Try
                While oLegDV.Count > 0
                    oLegDV.Delete(0)
                End While
            Finally
                tdbOpenOrdersLegs.ResumeLayout()
            End Try
        End If

        ' A single-leg order ends with no leg rows, even if some existed before.
        If oOrder.MultiLeg Then
            tdbOpenOrdersLegs.SuspendLayout()
            Try
                For Each oMultiLeg In oOrder.MultiLegs
                    oRow = mdtOrderLegs.NewRow
                    oRow.Item("Account Name") = oOrder.AccountName
                    oRow.Item("Order Token") = oOrder.Token
                    oRow.Item("Symbol") = oMultiLeg.Symbol
                    oRow.Item("SymbolType") = oMultiLeg.SymbolType
                    oRow.Item("Order Action") = oMultiLeg.OrderAction
                    oRow.Item("Quantity") = oMultiLeg.Quantity
                    oRow.Item("Last Price") = oMultiLeg.LastPrice
                    mdtOrderLegs.Rows.Add(oRow)
                Next
            Finally
                tdbOpenOrdersLegs.ResumeLayout()
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Switches the shown account by filtering both views. Rows of other accounts stay in the
    ''' tables and come back when their account is chosen again.
    ''' </summary>
    Friend Sub ChangeAccount(ByVal oAccount As IAccount)
        msAccountName = oAccount.AccountName

        mdvOpenOrders.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"
        ' The legs view is filtered by account only here; selecting an order later narrows it to
        ' that order's token.
        mdvOrderLegs.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"
        ' Clearing the selection runs the selection logic again, so the buttons match an empty
        ' selection under the new filter.
        moGridOpenOrders.SelectRow(-1)
    End Sub


#End Region
End Class
