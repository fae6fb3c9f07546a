' Shows one account's historical orders in a grid, with a child grid of multi-leg legs; each grid
' is backed by a local DataTable wrapped in a DataView. Initialize must run first: it builds the
' tables, wraps them in views, binds the grids and takes the grid's scroll bars, which the add and
' remove methods use later. Callers fill the data with AddHistOrders for a batch or AddHistOrder
' for one order, and pick the visible account with ChangeAccount. AddHistOrder replaces any row
' with the same key and rebuilds that order's legs. User actions never change the data directly:
' delete and double-click only raise OnDeleteOrder and OnChartSymbol for the owner to handle, and
' Terminate saves grid layouts to the INI and disposes the tables and views.
Option Strict On
Option Explicit On 

Imports ZenveLor.modLocalize
Imports SyvaNo.modOrderUtils
Imports VelnoMex.modDBUtils
Imports VelnoMex.CGrid
Imports ZenveLor
Imports VelnoMex
Imports System.Windows.Forms
Imports VelnoMex.COrderUtils

Friend Class ctlHistOrders
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Raised once for each selected row when the user confirms a delete. The control removes
    ''' nothing itself, so rows only go away if a handler calls RemoveOrder or RemoveByAccount.
    ''' </summary>
    Friend Event OnDeleteOrder(ByVal sOrderNumber As String)
    ''' <summary>
    ''' Raised on double-click with the symbol fields of the first selected row.
    ''' </summary>
    Friend Event OnChartSymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

    Private Const INI_SECTION_SETTINGS As String = "HistOrders Control Settings"
    Private Const INI_ITEM_HIST_ORDERS_SORT As String = "Hist Orders Sort"
    ''' <summary>
    ''' Both colors are read through ColorTranslator.FromOle in the two row-style handlers;
    ''' STOP_COLOR colors both Cover and SellShort rows.
    ''' </summary>
    Private Const STOP_COLOR As Integer = &HCF8F11
    Private Const BUY_COLOR As Integer = &H80FF80

    ''' <summary>
    ''' These wrappers are created in InitializeGrid. SelectionChanged on moGridHistOrders drives
    ''' the leg filter, and SelectRow(-1) on it clears the selection.
    ''' </summary>
    Private WithEvents moGridHistOrders As CGrid
    Private WithEvents moGridOrderLegs As CGrid
    ''' <summary>
    ''' Both bars are taken from the orders grid's child controls in Initialize. The vertical one is
    ''' read by its scroll handler and written back after rows are added or removed.
    ''' </summary>
    Private WithEvents moHScrollBar As HScrollBar
    Private WithEvents moVScrollBar As VScrollBar

    'Local Orders
    Private mdtHistOrders As DataTable
    ''' <summary>
    ''' Sorted by Date, Order Number and Order Event, and filtered to one account by ChangeAccount.
    ''' Row indexes from SelectedRows and from e.Row are positions in this view, not in
    ''' mdtHistOrders.
    ''' </summary>
    Private mdvHistOrders As DataView
    'Local Order Legs
    Private mdtHistOrderLegs As DataTable
    ''' <summary>
    ''' The filter is set in two ways: ChangeAccount sets it to the whole account, and each change
    ''' of the orders selection narrows it to one order.
    ''' </summary>
    Private mdvHistOrderLegs As DataView
    'Account Settings
    Private msAccountName As String
    ''' <summary>
    ''' When True, the delete button is hidden and disabled and the context menu never opens, so no
    ''' delete event can be raised.
    ''' </summary>
    Private mbVirtualBroker As Boolean
    ''' <summary>
    ''' The last value the user scrolled the vertical bar to. Only moVScrollBar_Scroll writes it,
    ''' and it is written back to the bar after rows change so the view stays in place.
    ''' </summary>
    Private mnVScrollValue As Integer

    Private mnHScrollValue As Integer

    Protected Overrides Sub TranslateForm()
        cmdDeleteRecord.Text = TL("&Delete Orders")
        ttMain.SetToolTip(tdbHistOrders, TL("Historical Orders"))
    End Sub

    ''' <summary>
    ''' Handles both the button and the context menu's cancel item. Order numbers are read from the
    ''' view into an array before any event is raised, so a handler that deletes rows cannot shift
    ''' positions still to be read. Two selected rows of one order, for example with different Order
    ''' Event values, yield the same number twice, and the event fires twice for it.
    ''' </summary>
    Private Sub cmdDeleteRecord_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteRecord.Click, mnuOrdersCancel.Click
        Const sPROC As String = "cmdDeleteRecord_Click"

        Dim sNativeStack As String = String.Empty
        Dim lIDX As Integer
        Dim lROW As Integer
        Dim nResult As MsgBoxResult
        Dim sRecordIDs() As String

        Try

            If tdbHistOrders.SelectedRows.Count <= 0 Then
                MsgBox(TL("Select an order to delete."), MsgBoxStyle.Information, TL("Delete Order"))
                Exit Sub
            End If

            ' Any answer but Yes, including closing the box, ends the handler without raising
            ' anything.
            nResult = MsgBox(TL("Are you sure you want to delete the selected orders?"), MsgBoxStyle.YesNo, TL("Confirm Removal of Order Record"))

            If nResult <> MsgBoxResult.Yes Then Exit Sub

            ReDim sRecordIDs(tdbHistOrders.SelectedRows.Count - 1)
            For lIDX = 0 To tdbHistOrders.SelectedRows.Count - 1
                lROW = tdbHistOrders.SelectedRows(lIDX)
                sRecordIDs(lIDX) = CStr(mdvHistOrders.Item(lROW).Item("Order Number"))
            Next

            For lIDX = 0 To sRecordIDs.Length - 1
                RaiseEvent OnDeleteOrder(sRecordIDs(lIDX))
            Next

            ' The selection is cleared afterwards so its indexes no longer point at positions
            ' whose rows a handler may have removed.
            Me.moGridHistOrders.SelectRow(-1)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            ' Only exceptions for which FilterNativeException returns True are caught here; others
            ' propagate. The call also fills sNativeStack, which is appended to the managed stack
            ' trace in the log. Every handler below follows the same pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    Private Sub moGridHistOrders_SelectionChanged() Handles moGridHistOrders.SelectionChanged
        Const sPROC As String = "moGridHistOrders_SelectionChanged"

        Dim sNativeStack As String = String.Empty

        Dim drvHistOrder As DataRowView
        Dim lROW As Integer

        Try

            ' The delete button follows the selection on every change, including when the
            ' selection becomes empty, so this runs before the early exit.
            cmdDeleteRecord.Enabled = ((Me.tdbHistOrders.SelectedRows.Count <> 0) And Not mbVirtualBroker)
            If Me.tdbHistOrders.SelectedRows.Count <= 0 Then Exit Sub

            ' With multi-select, only the first selected row decides which legs are shown.
            lROW = Me.tdbHistOrders.SelectedRows(0)

            ' Guards against an index left over after the view shrank or was re-filtered.
            If lROW < 0 Or lROW >= Me.mdvHistOrders.Count Then Exit Sub

            drvHistOrder = Me.mdvHistOrders.Item(lROW)

            ' Replaces the account-wide filter set by ChangeAccount, so the child grid shows only
            ' this order's legs. Both values go through SQLFixup before being quoted, and the
            ' filter stays until the next selection or ChangeAccount.
            mdvHistOrderLegs.RowFilter = "[Account Name] = '" & SQLFixup(CStr(drvHistOrder.Item("Account Name"))) _
                                    & "' AND [Order Number] = '" & SQLFixup(CStr(drvHistOrder.Item("Order Number"))) & "'"

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    Private Sub tdbHistOrders_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbHistOrders.MouseUp
        Const sPROC As String = "tdbHistOrders_MouseUp"

        Dim sNativeStack As String = String.Empty

        Try

            ' No menu opens for a virtual broker or an empty view, and a left click does nothing
            ' here.
            If mbVirtualBroker Then Exit Sub
            If mdvHistOrders.Count = 0 Then Exit Sub

            If e.Button = Windows.Forms.MouseButtons.Right Then

                ' The cancel item is shown only when rows are selected, so the menu can open
                ' without it.
                mnuOrdersCancel.Visible = (tdbHistOrders.SelectedRows.Count > 0)

                ' The point is given in the grid's coordinates, so the menu appears at the click.
                mnuOrders.Show(tdbHistOrders, New System.Drawing.Point(e.X, e.Y))

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    Private Sub tdbHistOrders_HeadClick(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbHistOrders.HeadClick
        Const sPROC As String = "tdbHistOrders_HeadClick"

        Dim sNativeStack As String = String.Empty

        Try

            ' Selected rows are view positions, and with AllowSort on, a header click can reorder
            ' the view. Clearing the selection keeps a later delete or double-click from reaching
            ' whatever row moves into a selected position.
            Me.moGridHistOrders.SelectRow(-1)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    Private Sub tdbHistOrders_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbHistOrders.DoubleClick
        Const sPROC As String = "tdbHistOrders_DoubleClick"

        Dim sNativeStack As String = String.Empty
        Dim lROW As Integer
        Dim nSymbolType As enuSymbolType
        Dim sAccountName, sSymbol, sCountry, sExchange As String

        Try

            ' When several rows are selected, only the first is charted.
            If Me.tdbHistOrders.SelectedRows.Count <= 0 Then Exit Sub
            lROW = Me.tdbHistOrders.SelectedRows.Item(0)

            If lROW < 0 Or lROW >= mdvHistOrders.Count Then Exit Sub

            sAccountName = CStr(mdvHistOrders.Item(lROW).Item("Account Name"))
            sSymbol = CStr(mdvHistOrders.Item(lROW).Item("Symbol"))
            sCountry = CStr(mdvHistOrders.Item(lROW).Item("Country"))
            sExchange = CStr(mdvHistOrders.Item(lROW).Item("Exchange"))
            ' SymbolType is stored as Int16 and is converted back to enuSymbolType for the event.
            nSymbolType = CType(mdvHistOrders.Item(lROW).Item("SymbolType"), enuSymbolType)

            RaiseEvent OnChartSymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)

            Exit Sub

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' FetchRowStyles is switched on in InitializeGrid, so the grid requests a style for each row
    ''' through this handler.
    ''' </summary>
    Private Sub tdbHistOrders_FetchRowStyle(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) Handles tdbHistOrders.FetchRowStyle

        Const sPROC As String = "tdbHistOrders_FetchRowStyle"
        Dim sNativeStack As String = String.Empty

        Dim eOrderEvent As IOrder.enuOrderEvent
        Dim eOrderAction As IOrder.enuOrderAction

        Try

            ' Rows outside the view's range, such as any the grid requests past the last record,
            ' are left unstyled.
            If e.Row < 0 Or e.Row >= Me.mdvHistOrders.Count Then Exit Sub

            'Set the color based on the order event and type...
            eOrderEvent = CType(Me.mdvHistOrders.Item(e.Row).Item("Order Event"), IOrder.enuOrderEvent)
            ' Rows whose event is as-of-close price, close alert exceeded, expired or price alert
            ' exceeded keep the default style; only rows with other events are colored.
            Select Case eOrderEvent

                Case IOrder.enuOrderEvent.enuOrderAsOfClosePrice
                    Exit Sub

                Case IOrder.enuOrderEvent.enuOrderCloseAlertExceeded
                    Exit Sub

                Case IOrder.enuOrderEvent.enuOrderExpired
                    Exit Sub

                Case IOrder.enuOrderEvent.enuOrderPriceAlertExceeded
                    Exit Sub

            End Select

            'If this is a MultiLeg order we paint the row as yellow
            '==================================================================================
            If CBool(Me.mdvHistOrders.Item(e.Row).Item("MultiLeg")) = True Then
                ' The MultiLeg flag takes precedence, so a multi-leg row's own action plays no
                ' part in its color.
                e.CellStyle.BackColor = Color.Yellow

            Else

                eOrderAction = CType(Me.mdvHistOrders.Item(e.Row).Item("Order Action"), IOrder.enuOrderAction)
                ' Cover and SellShort share STOP_COLOR, and any action not listed keeps the
                ' default color.
                Select Case eOrderAction

                    Case IOrder.enuOrderAction.enuBuy
                        e.CellStyle.BackColor = ColorTranslator.FromOle(BUY_COLOR)

                    Case IOrder.enuOrderAction.enuCover
                        e.CellStyle.BackColor = ColorTranslator.FromOle(STOP_COLOR)

                    Case IOrder.enuOrderAction.enuSellShort
                        e.CellStyle.BackColor = ColorTranslator.FromOle(STOP_COLOR)

                    Case IOrder.enuOrderAction.enuSell
                        e.CellStyle.BackColor = System.Drawing.Color.Tomato

                End Select
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    Private Sub tdbHistOrdersLegs_FetchRowStyle(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) Handles tdbHistOrdersLegs.FetchRowStyle

        Const sPROC As String = "tdbHistOrdersLegs_FetchRowStyle"
        Dim sNativeStack As String = String.Empty

        Dim nOrdAction As IOrder.enuOrderAction

        Try
            'do some checking to prevent errors and drawing of the first empty row
            If e.Row < 0 Or e.Row >= Me.mdvHistOrderLegs.Count Then Exit Sub

            ' Uses the same action-to-color mapping as the orders grid, but legs have no event or
            ' MultiLeg check.
            nOrdAction = CType(Me.mdvHistOrderLegs.Item(e.Row).Item("Order Action"), IOrder.enuOrderAction)
            Select Case nOrdAction
                Case IOrder.enuOrderAction.enuBuy
                    e.CellStyle.BackColor = ColorTranslator.FromOle(BUY_COLOR)
                Case IOrder.enuOrderAction.enuCover
                    e.CellStyle.BackColor = ColorTranslator.FromOle(STOP_COLOR)
                Case IOrder.enuOrderAction.enuSellShort
                    e.CellStyle.BackColor = ColorTranslator.FromOle(STOP_COLOR)
                Case IOrder.enuOrderAction.enuSell
                    e.CellStyle.BackColor = System.Drawing.Color.Tomato
                Case Else 'do nothing
            End Select

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Raised only for columns whose NumberFormat is set to "FormatText Event" in InitializeGrid.
    ''' Those columns hold numeric codes and raw prices, and this handler turns them into display
    ''' text.
    ''' </summary>
    Private Sub tdbHistOrders_FormatText(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbHistOrders.FormatText
        Const sPROC As String = "tdbHistOrders_FormatText"
        Dim sNativeStack As String = String.Empty

        Dim sColumnName As String
        Dim drTemp As DataRow
        Dim dateTemp As Date
        Dim dblPrice As Double
        Dim nAction As IOrder.enuOrderAction
        Dim nEvent As IOrder.enuOrderEvent
        Dim nSymbolType As enuSymbolType
        Dim eOrderType As IOrder.enuOrderType

        Try

            ' The column is matched by DataField, and StrComp with CompareMethod.Text compares
            ' case-insensitively.
            sColumnName = e.Column.DataField
            If e.Row < 0 Or e.Row >= Me.mdvHistOrders.Count Then Exit Sub

            If StrComp(sColumnName, "Order Action", CompareMethod.Text) = 0 Then

                ' A multi-leg row shows the text Multi-Leg instead of its stored action code.
                If CBool(mdvHistOrders.Item(e.Row).Item("MultiLeg")) = True Then
                    e.Value = "Multi-Leg"
                    Exit Sub
                End If

                nAction = CType(Me.mdvHistOrders.Item(e.Row).Item(sColumnName), IOrder.enuOrderAction)
                e.Value = OrderActionToString(nAction)

            ElseIf StrComp(sColumnName, "Order Type", CompareMethod.Text) = 0 Then

                eOrderType = CType(Me.mdvHistOrders.Item(e.Row).Item(sColumnName), IOrder.enuOrderType)
                e.Value = OrderTypeToString(eOrderType)

            ElseIf StrComp(sColumnName, "Order Event", CompareMethod.Text) = 0 Then

                nEvent = CType(Me.mdvHistOrders.Item(e.Row).Item(sColumnName), IOrder.enuOrderEvent)
                e.Value = OrderEventToString(nEvent)

            ElseIf StrComp(sColumnName, "Date", CompareMethod.Text) = 0 Then

                dateTemp = CDate(Me.mdvHistOrders.Item(e.Row).Item(sColumnName))
                Select Case Hour(dateTemp)
                    Case 0
                        If Minute(dateTemp) = 0 And Second(dateTemp) = 0 Then
                            e.Value = CStr(dateTemp.Date)
                        End If
                    Case Else
                        'Nothing to do
                End Select

            ElseIf StrComp(sColumnName, "Last Price", CompareMethod.Text) = 0 Or _
                StrComp(sColumnName, "Limit Price", CompareMethod.Text) = 0 Or _
                StrComp(sColumnName, "Stop Price", CompareMethod.Text) = 0 Then

                ' Currency and forex prices go through RoundPrice with a step of 0.00001, and all
                ' other symbol types with 0.0001. The result is shown through ToString.
                nSymbolType = CType(Me.mdvHistOrders.Item(e.Row).Item("SymbolType"), enuSymbolType)
                dblPrice = CDbl(Me.mdvHistOrders.Item(e.Row).Item(sColumnName))

                If nSymbolType = enuSymbolType.enuCurrency Or nSymbolType = enuSymbolType.enuSymbolTypeForex Then
                    e.Value = RoundPrice(dblPrice, 0.00001).ToString
                Else
                    e.Value = RoundPrice(dblPrice, 0.0001).ToString
                End If

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Handles the two leg columns set to "FormatText Event" in InitializeGrid: Order Action and
    ''' Last Price.
    ''' </summary>
    Private Sub tdbHistOrdersLegs_FormatText(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbHistOrdersLegs.FormatText
        Const sPROC As String = "tdbHistOrdersLegs_FormatText"
        Dim sNativeStack As String = String.Empty

        Dim sColumnName As String
        Dim dblPrice As Double
        Dim nAction As IOrder.enuOrderAction
        Dim nSymbolType As enuSymbolType

        Try

            sColumnName = e.Column.DataField
            If e.Row < 0 Or e.Row >= mdvHistOrderLegs.Count Then Exit Sub

            If StrComp(sColumnName, "Order Action", CompareMethod.Text) = 0 Then

                nAction = CType(Me.mdvHistOrderLegs.Item(e.Row).Item(sColumnName), IOrder.enuOrderAction)
                e.Value = OrderActionToString(nAction)

            ElseIf StrComp(sColumnName, "Last Price", CompareMethod.Text) = 0 Then

                ' SymbolType is read from the leg row itself, so each leg is rounded by its own
                ' symbol type, not the parent order's.
                nSymbolType = CType(Me.mdvHistOrderLegs.Item(e.Row).Item("SymbolType"), enuSymbolType)
                dblPrice = CDbl(Me.mdvHistOrderLegs.Item(e.Row).Item(sColumnName))

                If nSymbolType = enuSymbolType.enuCurrency Or nSymbolType = enuSymbolType.enuSymbolTypeForex Then
                    e.Value = RoundPrice(dblPrice, 0.00001).ToString
                Else
                    e.Value = RoundPrice(dblPrice, 0.0001).ToString
                End If

            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    Private Sub moVScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moVScrollBar.Scroll
        Const sPROC As String = "moVScrollBar_Scroll"
        Dim sNativeStack As String = String.Empty

        Try

            ' Saved so the add and remove methods can restore this position after the data
            ' changes.
            mnVScrollValue = moVScrollBar.Value

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    Private Sub moHScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moHScrollBar.Scroll
        Const sPROC As String = "moHScrollBar_Scroll"
        Dim sNativeStack As String = String.Empty

        Try

            mnHScrollValue = moHScrollBar.Value

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Must be called once before any other Friend method, because it creates the tables, views and
    ''' grid wrappers those methods use. The order matters: tables come before the views that wrap
    ''' them, and views before InitializeGrid binds to them.
    ''' </summary>
    Friend Sub Initialize(ByVal oINI As CIni, ByVal bVirtualBroker As Boolean)
        ' Local Orders

        mbVirtualBroker = bVirtualBroker

        InitializeDataTable()

        mdvHistOrders = New DataView(mdtHistOrders)
        ' Sorting by Date first keeps the history chronological, and within one order its event
        ' rows follow Order Event order.
        mdvHistOrders.Sort = "[Date] Asc, [Order Number] Asc, [Order Event] Asc"

        ' Left unfiltered and unsorted until ChangeAccount or a selection change sets a filter.
        mdvHistOrderLegs = New DataView(mdtHistOrderLegs)

        InitializeGrid(oINI)

        ' No row is selected yet, so this leaves the button disabled; Visible hides it entirely
        ' for a virtual broker.
        Me.cmdDeleteRecord.Enabled = ((Me.tdbHistOrders.SelectedRows.Count <> 0) And Not mbVirtualBroker)
        Me.cmdDeleteRecord.Visible = Not mbVirtualBroker

        If bVirtualBroker Then
            ' With the delete button hidden, the grid is widened to nearly the control's full
            ' width.
            Me.tdbHistOrders.Width = Me.Width - 4
        End If

        ' The casts require the grid's first two child controls to be its vertical and then its
        ' horizontal scroll bar; any other order makes CType throw InvalidCastException. Assigning
        ' these WithEvents fields hooks up the scroll handlers.
        Me.moVScrollBar = CType(Me.tdbHistOrders.Controls(0), VScrollBar)
        Me.moHScrollBar = CType(Me.tdbHistOrders.Controls(1), HScrollBar)

    End Sub

    Private Sub InitializeDataTable()
        Dim aColumns(7) As DataColumn

        'for Local Orders
        mdtHistOrders = New DataTable("HistOrders")
        mdtHistOrders.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtHistOrders.Columns.Add("Order Number", Type.GetType("System.String"))
        mdtHistOrders.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtHistOrders.Columns.Add("Country", Type.GetType("System.String"))
        mdtHistOrders.Columns.Add("Exchange", Type.GetType("System.String"))
        mdtHistOrders.Columns.Add("SymbolType", Type.GetType("System.Int16"))
        mdtHistOrders.Columns.Add("Date", Type.GetType("System.DateTime"))
        mdtHistOrders.Columns.Add("Quantity", Type.GetType("System.Single"))
        mdtHistOrders.Columns.Add("Order Action", Type.GetType("System.Int16"))
        mdtHistOrders.Columns.Add("Order Type", Type.GetType("System.Int16"))
        mdtHistOrders.Columns.Add("Last Price", Type.GetType("System.Double"))
        mdtHistOrders.Columns.Add("Limit Price", Type.GetType("System.Double"))
        mdtHistOrders.Columns.Add("Stop Price", Type.GetType("System.Double"))
        mdtHistOrders.Columns.Add("Order Event", Type.GetType("System.Int16"))
        mdtHistOrders.Columns.Add("Message", Type.GetType("System.String"))
        mdtHistOrders.Columns.Add("MultiLeg", Type.GetType("System.Boolean"))

        aColumns(0) = mdtHistOrders.Columns("Account Name")
        aColumns(1) = mdtHistOrders.Columns("Order Number")
        aColumns(2) = mdtHistOrders.Columns("Symbol")
        aColumns(3) = mdtHistOrders.Columns("Country")
        aColumns(4) = mdtHistOrders.Columns("Exchange")
        aColumns(5) = mdtHistOrders.Columns("SymbolType")
        aColumns(6) = mdtHistOrders.Columns("Date")
        aColumns(7) = mdtHistOrders.Columns("Order Event")
        ' The orders key is these eight columns, so several rows for one order can coexist when
        ' their Date or Order Event differs. Adding a row with all eight values equal to an
        ' existing row makes Rows.Add throw a ConstraintException.
        mdtHistOrders.PrimaryKey = aColumns

        'for Local Order Legs
        mdtHistOrderLegs = New DataTable("OrderLegs")
        mdtHistOrderLegs.Columns.Add("Account Name", Type.GetType("System.String"))
        mdtHistOrderLegs.Columns.Add("Order Number", Type.GetType("System.String"))
        mdtHistOrderLegs.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtHistOrderLegs.Columns.Add("SymbolType", Type.GetType("System.Int16"))
        mdtHistOrderLegs.Columns.Add("Quantity", Type.GetType("System.Single"))
        mdtHistOrderLegs.Columns.Add("Order Action", Type.GetType("System.Int16"))
        mdtHistOrderLegs.Columns.Add("Last Price", Type.GetType("System.Double"))
        ' ReDim without Preserve drops the order key columns and gives a fresh three-slot array
        ' for the leg key.
        ReDim aColumns(2)
        aColumns(0) = mdtHistOrderLegs.Columns("Account Name")
        aColumns(1) = mdtHistOrderLegs.Columns("Order Number")
        aColumns(2) = mdtHistOrderLegs.Columns("Symbol")
        ' The leg key is Account Name, Order Number and Symbol. Two accounts with the same order
        ' number and leg symbol can each hold that leg.
        mdtHistOrderLegs.PrimaryKey = aColumns

    End Sub

    Private Sub InitializeGrid(ByVal oINI As CIni)
        Const adXYZ As Integer = 0

        ' These default column widths are passed to LoadGrid together with the INI, and adXYZ
        ' supplies the last entry.
        Dim adGridWidthDefaultHistOrders() As Integer = {130, 130, 130, 65, 120, 80, 95, 85, 70, 70, 70, 95, 110, adXYZ}
        Dim adGridWidthDefaultHistOrderLegs() As Integer = {130, 130, 130, 65, 65, 80, 80}

        InitGrid(tdbHistOrders)
        InitGrid(tdbHistOrdersLegs)

        LoadGrid(oINI, tdbHistOrders, adGridWidthDefaultHistOrders)
        LoadGrid(oINI, tdbHistOrdersLegs, adGridWidthDefaultHistOrderLegs)

        ' Both wrappers use simple multi-select, which lets tdbHistOrders.SelectedRows hold
        ' several rows for the delete handler.
        moGridHistOrders = New CGrid(tdbHistOrders, CGrid.enuMultiSelect.enuMultiSelectSimple, True)
        moGridOrderLegs = New CGrid(tdbHistOrdersLegs, CGrid.enuMultiSelect.enuMultiSelectSimple, True)

        moGridHistOrders.PageOneRow = True
        moGridOrderLegs.PageOneRow = True

        tdbHistOrders.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbHistOrdersLegs.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee

        tdbHistOrders.AllowColSelect = False
        tdbHistOrdersLegs.AllowColSelect = False

        ' Account Name and Order Number remain in the tables for filters and keys but are hidden
        ' from view. MultiLeg is shown only through the row color and the action text.
        tdbHistOrders.Splits(0).DisplayColumns("Account Name").Visible = False
        tdbHistOrders.Splits(0).DisplayColumns("Order Number").Visible = False
        tdbHistOrders.Splits(0).DisplayColumns("MultiLeg").Visible = False

        tdbHistOrdersLegs.Splits(0).DisplayColumns("Account Name").Visible = False
        tdbHistOrdersLegs.Splits(0).DisplayColumns("Order Number").Visible = False
        tdbHistOrdersLegs.Splits(0).DisplayColumns("SymbolType").Visible = False

        'For this grid we do all formatting of all the price columns and the action column in FormatText
        tdbHistOrders.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        tdbHistOrders.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"
        tdbHistOrders.Splits(0).DisplayColumns("Order Event").DataColumn.NumberFormat = "FormatText Event"
        tdbHistOrders.Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "FormatText Event"
        tdbHistOrders.Splits(0).DisplayColumns("Limit Price").DataColumn.NumberFormat = "FormatText Event"
        tdbHistOrders.Splits(0).DisplayColumns("Stop Price").DataColumn.NumberFormat = "FormatText Event"

        'For this grid we do all formatting of all the price columns and the action column in FormatText
        tdbHistOrdersLegs.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        tdbHistOrdersLegs.Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "FormatText Event"

        tdbHistOrders.FetchRowStyles = True
        tdbHistOrdersLegs.FetchRowStyles = True

        tdbHistOrders.AllowSort = True
        tdbHistOrdersLegs.AllowSort = True

        ' Binding to the views rather than the tables makes the grids follow the views' sort and
        ' row filters. The legs grid is attached as the child of the orders grid.
        tdbHistOrders.SetDataBinding(mdvHistOrders, "", True)
        tdbHistOrders.ChildGrid = tdbHistOrdersLegs
        tdbHistOrdersLegs.SetDataBinding(mdvHistOrderLegs, "", True)

    End Sub

    ''' <summary>
    ''' Both grids' layouts are saved to the INI before anything is disposed. Afterwards every data
    ''' field is Nothing, so any later call to ChangeAccount or to the add and remove methods throws
    ''' NullReferenceException.
    ''' </summary>
    Friend Sub Terminate(ByVal oINI As CIni)
        SaveGrid(oINI, tdbHistOrders)
        SaveGrid(oINI, tdbHistOrdersLegs)

        mdtHistOrders.Dispose()
        mdtHistOrderLegs.Dispose()
        mdvHistOrders.Dispose()
        mdvHistOrderLegs.Dispose()

        mdtHistOrders = Nothing
        mdtHistOrderLegs = Nothing
        mdvHistOrders = Nothing
        mdvHistOrderLegs = Nothing

        moGridHistOrders = Nothing

        moGridOrderLegs = Nothing

    End Sub

    ''' <summary>
    ''' Filtering both views to the account also replaces any single-order leg filter, so the legs
    ''' grid shows every leg of the account until an order is selected. Clearing the selection drops
    ''' indexes that pointed into the old filtered view.
    ''' </summary>
    Friend Sub ChangeAccount(ByVal oAccount As IAccount)
        msAccountName = oAccount.AccountName

        mdvHistOrders.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"
        mdvHistOrderLegs.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"

        moGridHistOrders.SelectRow(-1)

    End Sub

    ''' <summary>
    ''' Bulk load: each order gets one row, and every leg in its MultiLegs collection gets a leg row
    ''' keyed by the parent's account and order number. Nothing is removed first, so an order whose
    ''' eight key values match an existing row makes Rows.Add throw. The rest of the batch is then
    ''' skipped, while rows added before it stay.
    ''' </summary>
    Friend Sub AddHistOrders(ByVal colHistOrders As IOrderCollection)
        Dim drOrder As DataRow
        Dim drOrderLeg As DataRow
        Dim dvAccount, dvOrders As DataView
        Dim oOrder As IOrder
        Dim oOrderLeg As IMultiLeg

        For Each oOrder In colHistOrders.Orders
            drOrder = mdtHistOrders.NewRow
            drOrder("Account Name") = oOrder.AccountName
            drOrder("Order Number") = oOrder.OrderNumber
            drOrder("Symbol") = oOrder.Symbol
            drOrder("Country") = oOrder.Country
            drOrder("Exchange") = oOrder.Exchange
            drOrder("SymbolType") = oOrder.SymbolType
            drOrder("Date") = oOrder.OrderDate
            drOrder("Order Action") = oOrder.OrderAction
            drOrder("Order Type") = oOrder.OrderType
            drOrder("Quantity") = oOrder.Quantity
            drOrder("Last Price") = oOrder.LastPrice
            drOrder("Limit Price") = oOrder.LimitPrice
            drOrder("Stop Price") = oOrder.StopPrice
            drOrder("Order Event") = oOrder.OrderEvent
            ' A missing message is stored as an empty string, so the column never holds Nothing
            ' from this path.
            drOrder("Message") = CStr(IIf(oOrder.Message Is Nothing, "", oOrder.Message))
            drOrder("MultiLeg") = oOrder.MultiLeg
            mdtHistOrders.Rows.Add(drOrder)

            For Each oOrderLeg In oOrder.MultiLegs
                drOrderLeg = mdtHistOrderLegs.NewRow
                drOrderLeg("Account Name") = oOrder.AccountName
                drOrderLeg("Order Number") = oOrder.OrderNumber
                drOrderLeg("Symbol") = oOrderLeg.Symbol
                drOrderLeg("SymbolType") = oOrderLeg.SymbolType
                drOrderLeg("Order Action") = oOrderLeg.OrderAction
                drOrderLeg("Quantity") = oOrderLeg.Quantity
                drOrderLeg("Last Price") = oOrderLeg.LastPrice
                mdtHistOrderLegs.Rows.Add(drOrderLeg)
            Next

        Next

    End Sub

    ''' <summary>
    ''' Works as an upsert: RemoveOrder deletes any row with the same eight key values, so the add
    ''' that follows cannot collide on the primary key. Layout is suspended around the add and the
    ''' saved scroll position is restored in Finally; AddOrderLegs then replaces this order's legs.
    ''' </summary>
    Friend Sub AddHistOrder(ByVal oOrder As IOrder)

        Dim dvLocalOrders As New DataView(mdtHistOrders)

        Dim drOrder As DataRow

        RemoveOrder(oOrder)

        drOrder = mdtHistOrders.NewRow
        drOrder("Account Name") = oOrder.AccountName
        drOrder("Order Number") = oOrder.OrderNumber
        drOrder("Symbol") = oOrder.Symbol
        drOrder("Country") = oOrder.Country
        drOrder("Exchange") = oOrder.Exchange
        drOrder("SymbolType") = oOrder.SymbolType
        drOrder("Date") = oOrder.OrderDate
        drOrder("Order Action") = oOrder.OrderAction
        drOrder("Order Type") = oOrder.OrderType
        drOrder("Quantity") = oOrder.Quantity
        drOrder("Last Price") = oOrder.LastPrice
        drOrder("Limit Price") = oOrder.LimitPrice
        drOrder("Stop Price") = oOrder.StopPrice
        drOrder("Order Event") = oOrder.OrderEvent
        drOrder("Message") = CStr(IIf(oOrder.Message Is Nothing, "", oOrder.Message))
        drOrder("MultiLeg") = oOrder.MultiLeg

        tdbHistOrders.SuspendLayout()
        Try

            mdtHistOrders.Rows.Add(drOrder)

        Finally

            ' Reset the scroll position to stay in the same place after the removeorder/AddOrder
            If mnVScrollValue >= Me.moVScrollBar.Minimum AndAlso mnVScrollValue <= Me.moVScrollBar.Maximum Then
                ' This line is reached only when the saved value lies inside the bar's current
                ' range, because setting ScrollBar.Value outside Minimum..Maximum throws
                ' ArgumentOutOfRangeException. For example, if Maximum is 40 after the rows
                ' change, a saved value of 55 leaves the bar as it is.
                Me.moVScrollBar.Value = mnVScrollValue
            End If

            ' Resumed in Finally, so a failed Rows.Add still leaves the grid's layout running.
            tdbHistOrders.ResumeLayout()
        End Try

        ' Runs after the order row is in place and outside the suspension above, because
        ' AddOrderLegs suspends the legs grid itself.
        AddOrderLegs(oOrder)

    End Sub

    ''' <summary>
    ''' The filter names the same eight columns as the primary key, so it matches at most one row.
    ''' Date is written in the round-trip "o" format with the table's locale, which keeps fractional
    ''' seconds in the literal. Leg rows are left untouched here.
    ''' </summary>
    Friend Sub RemoveOrder(ByVal oOrder As IOrder)

        Dim dvLocalOrders As New DataView(mdtHistOrders)
        Dim dvOrder As DataView

        ' dvOrder is the same object as dvLocalOrders, so the filter set on it is the one the loop
        ' reads. A new view over the table is used so the grid's account filter and sort cannot
        ' hide the row.
        dvOrder = dvLocalOrders
        dvOrder.RowFilter = "[Account Name] = '" & SQLFixup(oOrder.AccountName) _
                                        & "' AND [Order Number] = '" & SQLFixup(oOrder.OrderNumber) _
                                        & "' AND [Symbol] = '" & SQLFixup(oOrder.Symbol) _
                                        & "' AND [Country] = '" & SQLFixup(oOrder.Country) _
                                        & "' AND [Exchange] = '" & SQLFixup(oOrder.Exchange) _
                                        & "' AND [SymbolType] = " & CStr(oOrder.SymbolType) _
                                        & " AND [Date] = '" & String.Format(mdtHistOrders.Locale, "{0:o}", oOrder.OrderDate) _
                                        & "' AND [Order Event] = " & CStr(oOrder.OrderEvent)

        If dvLocalOrders.Count > 0 Then
            tdbHistOrders.SuspendLayout()
            Try

                ' After Delete(0), the row drops out of the view's current rows, so Count falls by
                ' one on each pass and index 0 stays valid until the view is empty.
                Do While (dvLocalOrders.Count > 0)
                    dvLocalOrders.Delete(0)
                Loop

            Finally

                ' Reset the scroll position to stay in the same place after the removeorder/AddOrder
                If mnVScrollValue >= Me.moVScrollBar.Minimum AndAlso mnVScrollValue <= Me.moVScrollBar.Maximum Then
                    Me.moVScrollBar.Value = mnVScrollValue
                End If

                tdbHistOrders.ResumeLayout()
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Deletes every order and leg row for the account from the tables, through new views so the
    ''' grids' current filters have no effect. Each table is handled in its own suspended block, and
    ''' a block is skipped when nothing matches.
    ''' </summary>
    Friend Sub RemoveByAccount(ByVal sAccountName As String)

        Dim dvLocalOrders As New DataView(mdtHistOrders)
        Dim dvLocalOrderLegs As New DataView(mdtHistOrderLegs)

        dvLocalOrders.RowFilter = "[Account Name] = '" & SQLFixup(sAccountName) & "'"
        dvLocalOrderLegs.RowFilter = "[Account Name] = '" & SQLFixup(sAccountName) & "'"

        If dvLocalOrders.Count > 0 Then
            tdbHistOrders.SuspendLayout()
            Try
                Do While (dvLocalOrders.Count > 0)
                    dvLocalOrders.Delete(0)
                Loop
            Finally

                ' Reset the scroll position to stay in the same place after the removeorder/AddOrder
                If mnVScrollValue >= Me.moVScrollBar.Minimum AndAlso mnVScrollValue <= Me.moVScrollBar.Maximum Then
                    Me.moVScrollBar.Value = mnVScrollValue
                End If

                tdbHistOrders.ResumeLayout()
            End Try
        End If

        If dvLocalOrderLegs.Count > 0 Then
            Me.tdbHistOrdersLegs.SuspendLayout()
            Try
                Do While (dvLocalOrderLegs.Count > 0)
                    dvLocalOrderLegs.Delete(0)
                Loop
            Finally

                ' Reset the scroll position to stay in the same place after the removeorder/AddOrder
                If mnVScrollValue >= Me.moVScrollBar.Minimum AndAlso mnVScrollValue <= Me.moVScrollBar.Maximum Then
                    ' The orders grid's saved vertical position is also written back after the leg
                    ' deletions.
                    Me.moVScrollBar.Value = mnVScrollValue
                End If

                Me.tdbHistOrdersLegs.ResumeLayout()
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Replaces an order's legs. All legs for its account and order number are deleted first and
    ''' rebuilt from MultiLegs only when the MultiLeg flag is set, so an order that is no longer
    ''' multi-leg is left with none. Clearing first also keeps the new rows from colliding with old
    ''' ones on the Account Name, Order Number, Symbol key.
    ''' </summary>
    Private Sub AddOrderLegs(ByVal oOrder As IOrder)

        Dim dvLocalOrderLegs As New DataView(mdtHistOrderLegs)

        Dim dvOrderLegs As DataView
        Dim sbFilter As New System.Text.StringBuilder("")

        Dim oOrderLeg As IMultiLeg
        Dim drOrderLeg As DataRow

        'Remove any prior Multi Leg orders
        '=================================================================================
        dvOrderLegs = dvLocalOrderLegs

        ' Symbol is not part of this filter, so the order's legs for every symbol are removed.
        dvOrderLegs.RowFilter = "[Account Name] = '" & SQLFixup(oOrder.AccountName) _
                              & "' AND [Order Number] = '" & SQLFixup(oOrder.OrderNumber) & "'"

        If dvLocalOrderLegs.Count > 0 Then
            tdbHistOrdersLegs.SuspendLayout()

            Try
                Do While (dvLocalOrderLegs.Count > 0)
                    dvLocalOrderLegs.Delete(0)
                Loop

            Finally
                tdbHistOrdersLegs.ResumeLayout()
            End Try

        End If

        'Add the Multi Leg Name/ISIN information
        '==================================================================================
        If oOrder.MultiLeg Then
            tdbHistOrdersLegs.SuspendLayout()
            Try
                ' Two legs with the same symbol in one order share a key, so the second Rows.Add
                ' throws and any later legs are not added. Finally still resumes the layout.
                For Each oOrderLeg In oOrder.MultiLegs
                    drOrderLeg = mdtHistOrderLegs.NewRow
                    drOrderLeg("Account Name") = oOrder.AccountName
                    drOrderLeg("Order Number") = oOrder.OrderNumber
                    drOrderLeg("Symbol") = oOrderLeg.Symbol
                    drOrderLeg("SymbolType") = oOrderLeg.SymbolType
                    drOrderLeg("Order Action") = oOrderLeg.OrderAction
                    drOrderLeg("Quantity") = oOrderLeg.Quantity
                    drOrderLeg("Last Price") = oOrderLeg.LastPrice
                    mdtHistOrderLegs.Rows.Add(drOrderLeg)

                Next

            Finally
                tdbHistOrdersLegs.ResumeLayout()
            End Try


        End If

    End Sub

End Class
