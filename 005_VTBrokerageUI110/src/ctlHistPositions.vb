' Shows closed positions in a master grid, with each position's transactions in a child grid
' beneath it. Both grids are bound to sorted, filtered DataViews over two in-memory DataTables.
' Initialize must run before anything else: it builds the tables and views, restores the saved
' sort strings, binds the grids and takes hold of their scroll bars. Terminate writes the layout
' and sorts back to the INI and then drops the tables. A position and its transactions share eight
' key columns; every row filter here rebuilds that key as text, and selecting a position uses it
' to narrow the child view. Button and menu commands never change the tables themselves; they
' raise events carrying a position built from the selected row.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex
Imports VelnoMex.CGrid
Imports VelnoMex.modConstants
Imports VelnoMex.modDBUtils
Imports VelnoMex.COrderUtils
Imports VelnoMex.modStatusUtils
Imports VelnoMex.modOptionsUtils
Imports VelnoMex.modRegExUtils

''' <summary>
''' Each event handler below wraps its body in the same Try block, which logs native exception
''' details. The public Friend methods are the only way rows get into or out of the two tables.
''' </summary>
Friend Class ctlHistPositions
    Inherits ZenveLor.ctlBase

    '=========================================================================
    '= EVENTS
    '=========================================================================

    Friend Event OnOpenPosition(ByVal sAccountName As String, _
                       ByVal bHistorical As Boolean)
    ''' <summary>
    ''' Carries a position that holds only its key fields: account, symbol, country, exchange, type,
    ''' both dates and ManagerID. Prices and memo are not filled.
    ''' </summary>
    Friend Event OnEditPosition(ByVal oPosition As ZenveLor.IPosition, _
                       ByVal bHistorical As Boolean)
    ''' <summary>
    ''' Declared here but never raised inside this class.
    ''' </summary>
    Friend Event OnPositionUpdated(ByVal oPosition As ZenveLor.IPosition, _
                       ByVal bHistorical As Boolean)
    ''' <summary>
    ''' Raised with bConfirm always True from the delete command. The position carries the key
    ''' fields plus prices, P/L and memo.
    ''' </summary>
    Friend Event OnPositionRemoved(ByVal oPosition As ZenveLor.IPosition, _
                       ByVal bHistorical As Boolean, _
                       ByVal bConfirm As Boolean)
    ''' <summary>
    ''' Raised on a double-click with the identifying fields of the selected row, so the host can
    ''' open a chart.
    ''' </summary>
    Friend Event OnChartSymbol(ByVal sAccountName As String, _
                       ByVal sSymbol As String, _
                       ByVal sCountry As String, _
                       ByVal sExchange As String, _
                       ByVal nSymbolType As enuSymbolType)

    '=========================================================================
    '= CONSTANTS
    '=========================================================================

    Private Const INI_SECTION_SETTINGS As String = "HistPositions Control Settings"
    ''' <summary>
    ''' Key names under INI_SECTION_SETTINGS where the two sort strings are saved by Terminate and
    ''' read back by Initialize.
    ''' </summary>
    Private Const INI_ITEM_HIST_POSITIONS_SORT As String = "HistPositions Sort"
    Private Const INI_ITEM_HIST_TRANSACTIONS_SORT As String = "HistPositions Transactions Sort"
    ''' <summary>
    ''' Table names given to the two DataTables when InitializeDataTables creates them.
    ''' </summary>
    Private Const POSITIONS_TABLE As String = "Positions"
    Private Const TRANSACTIONS_TABLE As String = "Transactions"

    '=========================================================================
    '= DATA MEMBERS
    '=========================================================================

    Private WithEvents moGridPositions As CGrid
    ''' <summary>
    ''' CGrid wrappers created in InitializeGrids; WithEvents lets moGridPositions.SelectionChanged
    ''' drive the child filter.
    ''' </summary>
    Private WithEvents moGridTransactions As CGrid
    ''' <summary>
    ''' These four scroll bars are the grids' own child controls, cast from Controls(0) and
    ''' Controls(1) in Initialize. Their Scroll events record the positions that the mn*ScrollValue
    ''' fields hold.
    ''' </summary>
    Private WithEvents moPHScrollBar As HScrollBar
    Private WithEvents moPVScrollBar As VScrollBar
    Private WithEvents moTHScrollBar As HScrollBar
    Private WithEvents moTVScrollBar As VScrollBar
    ''' <summary>
    ''' Backing tables. The positions table has an eight-column primary key; the transactions table
    ''' has none, so it can hold duplicate rows.
    ''' </summary>
    Private mdtPositions As DataTable
    Private mdtTransactions As DataTable
    ''' <summary>
    ''' The grids bind to these views, not to the tables. Grid row indexes from SelectedRows and
    ''' e.Row are therefore indexes into the sorted, filtered view.
    ''' </summary>
    Private mdvPositions As DataView
    Private mdvTransactions As DataView
    ''' <summary>
    ''' One sorter shared by both grids; it turns a header click into a sort string and marks the
    ''' header accordingly.
    ''' </summary>
    Private moCustomSort As SyvaNo.CCustomSort
    ''' <summary>
    ''' Account currently shown. ChangeAccount compares against it to skip redundant refiltering.
    ''' </summary>
    Private msAccountName As String
    ''' <summary>
    ''' When True, the insert, edit and delete commands are hidden and disabled, and the context
    ''' menu is suppressed.
    ''' </summary>
    Private mbVirtualBroker As Boolean
    ''' <summary>
    ''' Last user-set scroll values, restored after rows are added or deleted so the grid doesn't
    ''' jump. Each is applied only when it lies within the bar's current Minimum to Maximum range.
    ''' </summary>
    Private mnPVScrollValue As Integer
    Private mnPHScrollValue As Integer
    Private mnTVScrollValue As Integer
    Private mnTHScrollValue As Integer

    '=========================================================================
    '= METHODS
    '=========================================================================

    Public Sub New()

        InitializeComponent()

    End Sub


    ''' <summary>
    ''' Sets localized captions through TL. The ampersand in each caption marks the keyboard
    ''' accelerator letter.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        cmdInsertPosition.Text = TL("&Insert Position")
        cmdEditPosition.Text = TL("&Edit Position")
        cmdDeletePosition.Text = TL("&Delete Position")
        ttMain.SetToolTip(Me.tdbHistPositions, TL("Historical Positions"))

    End Sub


    ''' <summary>
    ''' Repaints the positions grid whenever the control is shown or hidden.
    ''' </summary>
    Private Sub ctlHistPositions_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged

        Dim sNativeStack As String = String.Empty

        ' The Catch runs only when FilterNativeException returns True. Any other exception
        ' propagates to the caller. The filter runs before the stack unwinds, so
        ' GetExceptionPointers still refers to the exception in flight.
        Try

            tdbHistPositions.Refresh()

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            ' Logs the managed stack followed by the native stack text held in sNativeStack.
            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Shared by the button and the context-menu Add item.
    ''' </summary>
    Private Sub cmdInsertPosition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdInsertPosition.Click, mnuPositionsAdd.Click

        Dim sNativeStack As String = String.Empty

        Try

            ' True marks the request as historical. The account is whatever ChangeAccount last
            ' set, which may be Nothing before any account is chosen.
            RaiseEvent OnOpenPosition(msAccountName, True)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Shared by the button and the context-menu Edit item. It only reads the selected row and
    ''' hands the host a key-only position.
    ''' </summary>
    Private Sub cmdEditPosition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdEditPosition.Click, mnuPositionsEdit.Click

        Dim sNativeStack As String = String.Empty

        Dim oPosition As ZenveLor.IPosition
        Dim oTransView As DataView
        Dim nRow As Integer

        Try

            oTransView = New DataView(mdtTransactions)
            ' With no selection, the user is told to pick a row and no event is raised.
            If tdbHistPositions.SelectedRows.Count() > 0 Then
                ' The grid selection index addresses mdvPositions, so it reflects the current sort
                ' and account filter.
                nRow = tdbHistPositions.SelectedRows(0)

                ' Only the eight key fields are copied, which is enough for the host to locate the
                ' position.
                oPosition = New SyvaNo.CPosition
                oPosition.AccountName = CStr(mdvPositions(nRow)("Account Name"))
                oPosition.Symbol = CStr(mdvPositions(nRow)("Symbol"))
                oPosition.Country = CStr(mdvPositions(nRow)("Country"))
                oPosition.Exchange = CStr(mdvPositions(nRow)("Exchange"))
                oPosition.SymbolType = CType(mdvPositions(nRow)("SymbolType"), enuSymbolType)
                oPosition.EntryDate = CDate(mdvPositions(nRow)("Entry Date"))
                oPosition.ExitDate = CDate(mdvPositions(nRow)("Exit Date"))
                oPosition.ManagerID = CStr(mdvPositions(nRow)("ManagerID"))

                RaiseEvent OnEditPosition(oPosition, True)
            Else
                MsgBox(TL("Select a position to edit."), MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, TL("Edit Position"))
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Shared by the button and the context-menu Remove item. Nothing is deleted here; the host
    ''' receives the position through OnPositionRemoved.
    ''' </summary>
    Private Sub cmdDeletePosition_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdDeletePosition.Click, mnuPositionsRemove.Click

        Dim sNativeStack As String = String.Empty

        Dim oPosition As ZenveLor.IPosition
        Dim nRow As Integer

        Try

            If tdbHistPositions.SelectedRows.Count() > 0 Then
                nRow = tdbHistPositions.SelectedRows(0)

                ' Unlike edit, this copies prices, P/L and memo too, so the host has a full
                ' description of the position to confirm or delete.
                oPosition = New SyvaNo.CPosition
                oPosition.AccountName = CStr(mdvPositions(nRow)("Account Name"))
                oPosition.Symbol = CStr(mdvPositions(nRow)("Symbol"))
                oPosition.Country = CStr(mdvPositions(nRow)("Country"))
                oPosition.Exchange = CStr(mdvPositions(nRow)("Exchange"))
                oPosition.SymbolType = CType(mdvPositions(nRow)("SymbolType"), enuSymbolType)
                oPosition.EntryDate = CDate(mdvPositions(nRow)("Entry Date"))
                oPosition.ExitDate = CDate(mdvPositions(nRow)("Exit Date"))
                oPosition.EntryPrice = CDbl(mdvPositions(nRow)("Entry Price"))
                oPosition.ExitPrice = CDbl(mdvPositions(nRow)("Exit Price"))
                oPosition.RealizedPL = CDbl(mdvPositions(nRow)("Realized P/L"))
                oPosition.ManagerID = CStr(mdvPositions(nRow)("ManagerID"))
                oPosition.Memo = CStr(mdvPositions(nRow)("Memo"))

                ' The third argument, True, asks the handler to confirm with the user before
                ' removing.
                RaiseEvent OnPositionRemoved(oPosition, True, True)
            Else
                MsgBox(TL("Select a position to delete."), MsgBoxStyle.OkOnly Or MsgBoxStyle.Information, TL("Delete Position"))
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Remembers where the user left the positions grid's vertical bar. The add, update and remove
    ''' methods put it back there after changing rows.
    ''' </summary>
    Private Sub moPVScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moPVScrollBar.Scroll

        Dim sNativeStack As String = String.Empty

        Try

            ' Only user scrolling updates this field; values set in code are not recorded here.
            mnPVScrollValue = moPVScrollBar.Value

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    Private Sub moPHScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moPHScrollBar.Scroll

        Dim sNativeStack As String = String.Empty

        Try

            mnPHScrollValue = moPHScrollBar.Value

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    Private Sub moTVScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moTVScrollBar.Scroll

        Dim sNativeStack As String = String.Empty

        Try

            mnTVScrollValue = moTVScrollBar.Value

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    Private Sub moTHScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moTHScrollBar.Scroll

        Dim sNativeStack As String = String.Empty

        Try

            mnTHScrollValue = moTHScrollBar.Value

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Selection in the master grid drives two things: which commands are enabled, and which
    ''' transactions the child grid shows.
    ''' </summary>
    Private Sub moGridPositions_SelectionChanged() Handles moGridPositions.SelectionChanged

        Dim sNativeStack As String = String.Empty

        Dim sFilter As String

        Try

            ' Edit and delete need a selected row and are never enabled for a virtual broker.
            cmdEditPosition.Enabled = (tdbHistPositions.SelectedRows.Count() <> 0) And (Not mbVirtualBroker)
            cmdDeletePosition.Enabled = (tdbHistPositions.SelectedRows.Count() <> 0) And (Not mbVirtualBroker)
            If (tdbHistPositions.SelectedRows.Count() > 0) Then
                Dim nRow As Integer
                nRow = tdbHistPositions.SelectedRows(0)
                ' Guards against a selection index left over from a view that has since shrunk,
                ' for example after a delete or an account change.
                If ((nRow >= 0) And (nRow < mdvPositions.Count)) Then
                    Dim oRow As DataRowView
                    oRow = mdvPositions.Item(nRow)
                    ' Builds a filter on all eight key columns so that only this position's
                    ' transactions remain. Text values go through SQLFixup before quoting. The
                    ' dates use the round-trip "o" format in the table's locale, so equality
                    ' compares the exact stored DateTime value.
                    sFilter = "[Account Name] = '" & SQLFixup(CStr(oRow("Account Name"))) & "' " & _
                            "AND [Symbol] = '" & SQLFixup(CStr(oRow("Symbol"))) & "' " & _
                            "AND [Country] = '" & SQLFixup(CStr(oRow("Country"))) & "' " & _
                            "AND [Exchange] = '" & SQLFixup(CStr(oRow("Exchange"))) & "' " & _
                            "AND [SymbolType] = " & CInt(oRow("SymbolType")) & " " & _
                            "AND [Entry Date] = '" & _
                                    String.Format(mdtTransactions.Locale, "{0:o}", CDate(oRow("Entry Date"))) & "' " & _
                            "AND [Exit Date] = '" & _
                                    String.Format(mdtTransactions.Locale, "{0:o}", CDate(oRow("Exit Date"))) & "' " & _
                            "AND [ManagerID] = '" & SQLFixup(CStr(oRow("ManagerID"))) & "'"
                    ' This replaces the account-only filter set by ChangeAccount. RemoveByAccount
                    ' can still find the account name, because this filter text starts with the
                    ' same account clause.
                    mdvTransactions.RowFilter = sFilter
                End If
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Shows the positions context menu on a right-click. Edit and Remove appear only when a row is
    ''' selected.
    ''' </summary>
    Private Sub tdbHistPositions_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbHistPositions.MouseUp

        Dim sNativeStack As String = String.Empty

        Try

            ' A virtual broker gets no context menu at all.
            If mbVirtualBroker Then Exit Sub

            If e.Button = Windows.Forms.MouseButtons.Right Then
                mnuPositionsEdit.Visible = (tdbHistPositions.SelectedRows.Count > 0)
                mnuPositionsRemove.Visible = (tdbHistPositions.SelectedRows.Count > 0)
                ' The menu opens at the click point, in grid coordinates.
                mnuPositions.Show(tdbHistPositions, New Point(e.X, e.Y))
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Clears the selection first, because a selected view index would point at a different
    ''' position once the rows are reordered.
    ''' </summary>
    Private Sub tdbHistPositions_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbHistPositions.HeadClick

        Dim sNativeStack As String = String.Empty

        Try

            moGridPositions.SelectRow(-1)
            ' GetSort is given the clicked column and returns the sort expression applied to the
            ' view.
            mdvPositions.Sort = moCustomSort.GetSort(Me.tdbHistPositions.Splits(0).DisplayColumns(e.ColIndex))
            ' Pushes the new sort back onto all columns so the header sort indicators match the
            ' view.
            moCustomSort.SetSort(Me.tdbHistPositions.Splits(0).DisplayColumns, mdvPositions.Sort)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Same steps as the positions header click, applied to the child grid and its view.
    ''' </summary>
    Private Sub tdbHPTransactions_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbHPTransactions.HeadClick

        Dim sNativeStack As String = String.Empty

        Try

            moGridTransactions.SelectRow(-1)
            mdvTransactions.Sort = moCustomSort.GetSort(Me.tdbHPTransactions.Splits(0).DisplayColumns(e.ColIndex))
            moCustomSort.SetSort(Me.tdbHPTransactions.Splits(0).DisplayColumns, mdvTransactions.Sort)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Runs for the columns whose NumberFormat is "FormatText Event". It replaces the displayed
    ''' text while leaving the stored values alone.
    ''' </summary>
    Private Sub tdbHistPositions_FormatText(ByVal sender As Object, _
                       ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) _
                       Handles tdbHistPositions.FormatText

        Dim sNativeStack As String = String.Empty

        Dim sColumnName As String
        Dim dtDate As Date
        Dim dValue As Double
        Dim nSymbolType As enuSymbolType
        Dim sSymbol As String

        Try

            sColumnName = e.Column.DataField
            ' Ignores rows outside the view, which the grid can ask for while the view is
            ' changing.
            If ((e.Row < 0) Or (e.Row >= mdvPositions.Count)) Then Exit Sub

            If (StrComp(sColumnName, "Symbol", CompareMethod.Text) = 0) Then

                nSymbolType = CType(mdvPositions.Item(e.Row)("SymbolType"), enuSymbolType)
                sSymbol = CStr(mdvPositions.Item(e.Row)(sColumnName))

                ' Option symbols are shown as a short contract description; every other symbol
                ' type shows the raw symbol.
                If (nSymbolType = enuSymbolType.enuSymbolTypeOption) Then
                    e.Value = OptionContractDescriptionShort(sSymbol, True, False)
                Else
                    e.Value = sSymbol
                End If

            ElseIf ((StrComp(sColumnName, "Entry Date", CompareMethod.Text) = 0) Or _
                    (StrComp(sColumnName, "Exit Date", CompareMethod.Text) = 0)) Then

                dtDate = CDate(mdvPositions.Item(e.Row)(sColumnName))
                ' A date on or before the cutoff in this check means the position has no entry or
                ' no exit, and the column shows a localized placeholder instead of a date.
                If (dtDate <= #1/1/1970#) Then
                    If (StrComp(sColumnName, "Entry Date", CompareMethod.Text) = 0) Then
                        e.Value = TL("No Entry")
                    Else
                        e.Value = TL("No Exit")
                    End If
                ElseIf ((Hour(dtDate) = 0) And (Minute(dtDate) = 0) And (Second(dtDate) = 0)) Then
                    ' A time of exactly midnight is treated as date-only and shown without a time.
                    ' Any other time keeps the grid's default text.
                    e.Value = CStr(dtDate.Date)
                End If

            ElseIf ((StrComp(sColumnName, "Entry Price", CompareMethod.Text) = 0) Or _
                    (StrComp(sColumnName, "Exit Price", CompareMethod.Text) = 0)) Then

                nSymbolType = CType(mdvPositions.Item(e.Row)("SymbolType"), enuSymbolType)
                dValue = CDbl(mdvPositions.Item(e.Row)(sColumnName))
                ' Options and futures pass a step of 0.00001 to RoundPrice; all other types pass
                ' 0.0001. A price of 1.234567 is therefore handled at five places for a future and
                ' at four for a stock.
                If (nSymbolType = enuSymbolType.enuSymbolTypeOption) Or _
                        (nSymbolType = enuSymbolType.enuSymbolTypeFuture) Then
                    e.Value = RoundPrice(dValue, 0.00001).ToString
                Else
                    e.Value = RoundPrice(dValue, 0.0001).ToString
                End If

            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Colors the Realized P/L text by sign. FetchStyle is turned on only for that column in
    ''' InitializeGrids.
    ''' </summary>
    Private Sub tdbHistPositions_FetchCellStyle(ByVal sender As Object, _
                       ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) _
                       Handles tdbHistPositions.FetchCellStyle

        Dim sNativeStack As String = String.Empty

        Dim dValue As Double
        Dim sColumnName As String

        Try

            sColumnName = e.Column.DataColumn.DataField
            If ((e.Row < 0) Or (e.Row >= mdvPositions.Count)) Then Exit Sub
            If (sColumnName.CompareTo("Realized P/L") = 0) Then
                ' The value is rounded to cents before testing its sign. A P/L of -0.004 becomes 0
                ' and shows black rather than red.
                dValue = Math.Round(CDbl(mdvPositions.Item(e.Row)(sColumnName)), 2)
                If (dValue > 0) Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf (dValue < 0) Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' A double-click asks the host to chart the selected symbol. Nothing happens when no row is
    ''' selected or the index is outside the view.
    ''' </summary>
    Private Sub tdbHistPositions_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbHistPositions.DoubleClick

        Dim sNativeStack As String = String.Empty

        Dim nRow As Integer
        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType

        Try

            If (tdbHistPositions.SelectedRows.Count > 0) Then
                nRow = tdbHistPositions.SelectedRows(0)
                If ((nRow < 0) Or (nRow >= mdvPositions.Count)) Then Exit Sub
                sAccountName = CStr(mdvPositions.Item(nRow)("Account Name"))
                sSymbol = CStr(mdvPositions.Item(nRow)("Symbol"))
                sCountry = CStr(mdvPositions.Item(nRow)("Country"))
                sExchange = CStr(mdvPositions.Item(nRow)("Exchange"))
                nSymbolType = CType(mdvPositions.Item(nRow)("SymbolType"), enuSymbolType)
                ' The symbol type is passed along so the host can tell options and futures from
                ' other instruments.
                RaiseEvent OnChartSymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Formats the transaction columns marked "FormatText Event": order action, order type, price
    ''' and fees. The transaction date is adjusted the same way as the position dates when it falls
    ''' at midnight.
    ''' </summary>
    Private Sub tdbHPTransactions_FormatText(ByVal sender As Object, _
                       ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) _
                       Handles tdbHPTransactions.FormatText

        Dim sNativeStack As String = String.Empty

        Dim sColumnName As String
        Dim dtDate As Date
        Dim dValue As Double
        Dim nSymbolType As enuSymbolType
        Dim bMultiLeg As Boolean
        Dim nOrderActionType As IOrder.enuOrderAction
        Dim nOrderType As IOrder.enuOrderType
        Dim oCultureInfo As System.Globalization.CultureInfo

        Try

            sColumnName = e.Column.DataField
            ' Rows outside the view are skipped, as in the positions formatter.
            If ((e.Row < 0) Or (e.Row >= mdvTransactions.Count)) Then Exit Sub

            If (StrComp(sColumnName, "Order Action", CompareMethod.Text) = 0) Then

                nOrderActionType = CType(mdvTransactions.Item(e.Row)(sColumnName), IOrder.enuOrderAction)

                e.Value = OrderActionToString(nOrderActionType)

            ElseIf (StrComp(sColumnName, "Order Type", CompareMethod.Text) = 0) Then

                ' Cleared first, because the value is built by appending to it below.
                e.Value = ""

                nOrderType = CType(mdvTransactions.Item(e.Row)(sColumnName), IOrder.enuOrderType)
                bMultiLeg = CBool(mdvTransactions.Item(e.Row).Item("MultiLeg"))

                ' Multi-leg orders get an unlocalized "Multi-Leg " prefix before the order type
                ' text.
                If bMultiLeg Then
                    e.Value = "Multi-Leg "
                End If
                e.Value += OrderTypeToString(nOrderType)

            ElseIf (StrComp(sColumnName, "Transaction Date", CompareMethod.Text) = 0) Then

                dtDate = CDate(mdvTransactions.Item(e.Row)(sColumnName))
                ' Midnight times are shown as date only; there is no placeholder for missing dates
                ' in this grid.
                If ((Hour(dtDate) = 0) And (Minute(dtDate) = 0) And (Second(dtDate) = 0)) Then
                    e.Value = CStr(dtDate.Date)
                End If

            ElseIf (StrComp(sColumnName, "Price", CompareMethod.Text) = 0) Then

                nSymbolType = CType(mdvTransactions.Item(e.Row)("SymbolType"), enuSymbolType)
                dValue = CDbl(mdvTransactions.Item(e.Row)(sColumnName))
                ' Uses the same price steps as the positions grid, keyed on this row's own
                ' SymbolType.
                If (nSymbolType = enuSymbolType.enuSymbolTypeOption) Or (nSymbolType = enuSymbolType.enuSymbolTypeFuture) Then
                    e.Value = RoundPrice(dValue, 0.00001).ToString
                Else
                    e.Value = RoundPrice(dValue, 0.0001).ToString
                End If

            ElseIf (StrComp(sColumnName, "Fees", CompareMethod.Text) = 0) Then

                ' A fresh CultureInfo is built from the current culture's name. Its currency
                ' symbol is taken from that culture as registered, so user overrides made to the
                ' live culture object are not picked up.
                oCultureInfo = New System.Globalization.CultureInfo( _
                        System.Globalization.CultureInfo.CurrentCulture.Name)

                ' The currency symbol is placed before the number, formatted with at least two and
                ' at most five decimals. Fees of 1.5 show as the symbol followed by 1.50, and
                ' 0.123456 shows as 0.12346.
                e.Value = String.Format("{0}{1}", oCultureInfo.NumberFormat.CurrencySymbol,
                        Format(mdvTransactions.Item(e.Row)(sColumnName), "0.00###"))

            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Gives multi-leg transactions a yellow background. This works because InitializeGrids sets
    ''' FetchRowStyles to True for this grid only.
    ''' </summary>
    Private Sub tdbHPTransactions_FetchRowStyle(ByVal sender As Object, _
                       ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) _
                       Handles tdbHPTransactions.FetchRowStyle

        Dim sNativeStack As String = String.Empty

        Dim bMultiLeg As Boolean

        Try

            If ((e.Row < 0) Or (e.Row >= mdvTransactions.Count)) Then Exit Sub

            ' Rows that are not multi-leg keep the default style.
            bMultiLeg = CBool(mdvTransactions.Item(e.Row).Item("MultiLeg"))
            If bMultiLeg Then
                e.CellStyle.BackColor = Color.Yellow
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Colors Transaction Amount green, red or black by sign. The column name is compared
    ''' case-insensitively and, unlike the P/L column, the value is not rounded first.
    ''' </summary>
    Private Sub tdbHPTransactions_FetchCellStyle(ByVal sender As Object, _
                       ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) _
                       Handles tdbHPTransactions.FetchCellStyle

        Dim sNativeStack As String = String.Empty

        Dim dValue As Double
        Dim sColumnName As String

        Try

            sColumnName = e.Column.DataColumn.DataField
            If ((e.Row < 0) Or (e.Row >= mdvTransactions.Count)) Then Exit Sub
            If (sColumnName.ToUpper.CompareTo("Transaction Amount".ToUpper) = 0) Then
                dValue = CDbl(mdvTransactions.Item(e.Row)(sColumnName))
                If (dValue > 0) Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf (dValue < 0) Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Resizes the child grid to fit its rows whenever its binding context changes.
    ''' </summary>
    Private Sub tdbHPTransactions_BindingContextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbHPTransactions.BindingContextChanged

        Dim sNativeStack As String = String.Empty

        Try

            ' Height is the caption, plus each row's height with 2 added, plus the horizontal
            ' scroll bar, plus 8. A 20-pixel caption, three 16-pixel rows and a 17-pixel bar give
            ' 20 + 54 + 17 + 8 = 99.
            tdbHPTransactions.Height = (tdbHPTransactions.CaptionHeight + _
                    (tdbHPTransactions.Splits(0).Rows.Count() * (tdbHPTransactions.RowHeight + 2)) + _
                    tdbHPTransactions.Splits(0).HScrollBar.Height + _
                    8)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)

            LogError(oEx, Err.Number, Err.Description, _
                oEx.StackTrace & vbNewLine & vbNewLine & _
                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, _
                True)

        End Try

    End Sub


    ''' <summary>
    ''' Must be called once before any other method; until then the tables, views, sorter and grid
    ''' wrappers are all Nothing.
    ''' </summary>
    Friend Sub Initialize(ByVal oINI As VelnoMex.CIni, _
                       ByVal bVirtualBroker As Boolean)

        ' Stored first, because InitializeGrids reads it to choose which columns to show.
        mbVirtualBroker = bVirtualBroker

        'Initialize data tables and views
        InitializeDataTables()
        ' The views exist before the sorts are assigned, so the sort strings loaded from the INI
        ' apply to them directly.
        mdvPositions = New DataView(mdtPositions)
        mdvTransactions = New DataView(mdtTransactions)

        'Initialize custom sorter
        moCustomSort = New SyvaNo.CCustomSort

        'Set custom sorting...
        '  TDBgrid sort methods will use this object...
        mdvPositions.Sort = oINI.LoadData( _
                INI_SECTION_SETTINGS, INI_ITEM_HIST_POSITIONS_SORT, _
                "")
        ' With no saved sort, transactions fall back to date order, oldest first. Positions keep
        ' the view's default order.
        mdvTransactions.Sort = oINI.LoadData( _
                INI_SECTION_SETTINGS, INI_ITEM_HIST_TRANSACTIONS_SORT, _
                "[Transaction Date] Asc")
        ' Marks the header sort indicators to match the restored sort strings.
        moCustomSort.SetSort(Me.tdbHistPositions.Splits(0).DisplayColumns, mdvPositions.Sort)
        moCustomSort.SetSort(Me.tdbHPTransactions.Splits(0).DisplayColumns, mdvTransactions.Sort)

        ' Binds the grids. This must come after the views exist and their sorts are set.
        InitializeGrids(oINI)

        ' Insert is usable whenever this isn't a virtual broker, because it needs no selection.
        cmdInsertPosition.Enabled = Not mbVirtualBroker

        cmdEditPosition.Enabled = (tdbHistPositions.SelectedRows.Count() <> 0) And (Not mbVirtualBroker)
        cmdDeletePosition.Enabled = (tdbHistPositions.SelectedRows.Count() <> 0) And (Not mbVirtualBroker)

        cmdInsertPosition.Visible = Not mbVirtualBroker
        cmdEditPosition.Visible = Not mbVirtualBroker
        cmdDeletePosition.Visible = Not mbVirtualBroker

        ' Takes the grids' own scroll bars from fixed child-control positions: index 0 must be the
        ' vertical bar and index 1 the horizontal, or the cast throws InvalidCastException.
        moPVScrollBar = CType(tdbHistPositions.Controls(0), VScrollBar)
        moPHScrollBar = CType(tdbHistPositions.Controls(1), HScrollBar)

        moTVScrollBar = CType(tdbHPTransactions.Controls(0), VScrollBar)
        moTHScrollBar = CType(tdbHPTransactions.Controls(1), HScrollBar)

        'Set the initial state on load...
        If bVirtualBroker Then
            ' For a virtual broker, the positions grid is stretched to the control's width less 4
            ' pixels, since the command buttons are hidden.
            tdbHistPositions.Width = Me.Width - 4
        End If

    End Sub


    ''' <summary>
    ''' Defines the schema of both tables. The column names here are the ones every filter,
    ''' formatter and binding in this class refers to by string.
    ''' </summary>
    Private Sub InitializeDataTables()

        ' Upper bound 7 gives eight elements, one for each key column below.
        Dim oPrimaryKeys(7) As DataColumn

        'Create tables and columns
        mdtPositions = New DataTable(POSITIONS_TABLE)
        mdtPositions.Columns.Add("Account Name", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Symbol", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Country", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Exchange", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("SymbolType", System.Type.GetType("System.Int16"))
        mdtPositions.Columns.Add("Quantity", System.Type.GetType("System.Single"))
        mdtPositions.Columns.Add("Entry Date", System.Type.GetType("System.DateTime"))
        mdtPositions.Columns.Add("Exit Date", System.Type.GetType("System.DateTime"))
        mdtPositions.Columns.Add("Entry Price", System.Type.GetType("System.Double"))
        mdtPositions.Columns.Add("Exit Price", System.Type.GetType("System.Double"))
        mdtPositions.Columns.Add("Realized P/L", System.Type.GetType("System.Double"))
        mdtPositions.Columns.Add("ManagerID", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Memo", System.Type.GetType("System.String"))

        'Add primary keys
        oPrimaryKeys(0) = mdtPositions.Columns("Account Name")
        oPrimaryKeys(1) = mdtPositions.Columns("Symbol")
        oPrimaryKeys(2) = mdtPositions.Columns("Country")
        oPrimaryKeys(3) = mdtPositions.Columns("Exchange")
        oPrimaryKeys(4) = mdtPositions.Columns("SymbolType")
        oPrimaryKeys(5) = mdtPositions.Columns("Entry Date")
        oPrimaryKeys(6) = mdtPositions.Columns("Exit Date")
        oPrimaryKeys(7) = mdtPositions.Columns("ManagerID")
        ' Key on account, symbol, country, exchange, type, both dates and ManagerID; Quantity and
        ' prices are excluded. Adding a row whose key already exists makes Rows.Add throw
        ' ConstraintException.
        mdtPositions.PrimaryKey = oPrimaryKeys

        ' Transactions repeat the same eight key values as their position, which is how filters
        ' link them.
        mdtTransactions = New DataTable(TRANSACTIONS_TABLE)
        mdtTransactions.Columns.Add("Account Name", System.Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Symbol", System.Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Country", System.Type.GetType("System.String"))
        mdtTransactions.Columns.Add("Exchange", System.Type.GetType("System.String"))
        mdtTransactions.Columns.Add("SymbolType", System.Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Entry Date", System.Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("Exit Date", System.Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("Transaction Date", System.Type.GetType("System.DateTime"))
        mdtTransactions.Columns.Add("Order Action", System.Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Order Type", System.Type.GetType("System.Int16"))
        mdtTransactions.Columns.Add("Quantity", System.Type.GetType("System.Single"))
        mdtTransactions.Columns.Add("Price", System.Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Commission", System.Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Fees", System.Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("Transaction Amount", System.Type.GetType("System.Double"))
        mdtTransactions.Columns.Add("ManagerID", System.Type.GetType("System.String"))
        mdtTransactions.Columns.Add("MultiLeg", System.Type.GetType("System.Boolean"))

    End Sub


    ''' <summary>
    ''' Sets up both grids from the INI and binds them, making the transactions grid a child of the
    ''' positions grid.
    ''' </summary>
    Private Sub InitializeGrids(ByVal oINI As VelnoMex.CIni)

        ' Each array is passed to LoadGrid together with its grid.
        Dim anPosColWidths() As Integer = {130, 130, 70, 80, 130, 130, _
                70, 70, 65, 50}
        Dim anTransColWidths() As Integer = {120, 80, 100, 50, 60, 70, _
                70, 90, 0, 0}

        ' InitGrid comes before LoadGrid, and both come before the CGrid wrappers are created.
        Call VelnoMex.CGrid.InitGrid(tdbHistPositions)
        Call VelnoMex.CGrid.InitGrid(tdbHPTransactions)
        Call VelnoMex.CGrid.LoadGrid(oINI, tdbHistPositions, anPosColWidths)
        Call VelnoMex.CGrid.LoadGrid(oINI, tdbHPTransactions, anTransColWidths)
        ' Neither wrapper allows multi-select, so SelectedRows(0) is the only selection read
        ' anywhere in this class.
        moGridPositions = New CGrid(tdbHistPositions, _
                CGrid.enuMultiSelect.enuMultiSelectNone, True)
        moGridTransactions = New CGrid(tdbHPTransactions, _
                CGrid.enuMultiSelect.enuMultiSelectNone, True)
        ' Sets the PageOneRow option on both wrappers.
        moGridPositions.PageOneRow = True
        moGridTransactions.PageOneRow = True

        tdbHistPositions.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbHPTransactions.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee

        'Turn off column select since the default sort clears the current
        '  sort column. Even though the TDBGrid has had it's default sort
        '  modified, our sort events sets the col header to the default
        '  sort direction.
        tdbHistPositions.AllowColSelect = False
        tdbHPTransactions.AllowColSelect = False

        ' Account Name is hidden because both views are already filtered to one account. Memo
        ' shows only for non-virtual brokers and Fees only for virtual ones.
        tdbHistPositions.Splits(0).DisplayColumns("Account Name").Visible = False
        tdbHistPositions.Splits(0).DisplayColumns("Memo").Visible = Not mbVirtualBroker
        tdbHPTransactions.Splits(0).DisplayColumns("Fees").Visible = mbVirtualBroker
        tdbHPTransactions.Splits(0).DisplayColumns("ManagerID").Visible = False
        tdbHPTransactions.Splits(0).DisplayColumns("MultiLeg").Visible = False

        ' Enforces a 90-pixel minimum width for Symbol, even if a narrower width was loaded from
        ' the INI.
        If (tdbHistPositions.Splits(0).DisplayColumns("Symbol").Width < 90) Then
            tdbHistPositions.Splits(0).DisplayColumns("Symbol").Width = 90
        End If

        'Format the display to support construct symbols
        tdbHistPositions.Splits(0).DisplayColumns("Symbol").DataColumn.NumberFormat = "FormatText Event"

        'Format for date only
        tdbHistPositions.Splits(0).DisplayColumns("Entry Date").DataColumn.NumberFormat = "FormatText Event"
        tdbHistPositions.Splits(0).DisplayColumns("Exit Date").DataColumn.NumberFormat = "FormatText Event"

        'Format for prices
        tdbHistPositions.Splits(0).DisplayColumns("Entry Price").DataColumn.NumberFormat = "FormatText Event"
        tdbHistPositions.Splits(0).DisplayColumns("Exit Price").DataColumn.NumberFormat = "FormatText Event"

        'Format currency
        tdbHistPositions.Splits(0).DisplayColumns("Realized P/L").DataColumn.NumberFormat = "Currency"

        'Format for Order Actions
        tdbHPTransactions.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        tdbHPTransactions.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"

        'Format for prices
        tdbHPTransactions.Splits(0).DisplayColumns("Price").DataColumn.NumberFormat = "FormatText Event"

        'Format currency
        tdbHPTransactions.Splits(0).DisplayColumns("Commission").DataColumn.NumberFormat = "Currency"
        tdbHPTransactions.Splits(0).DisplayColumns("Fees").DataColumn.NumberFormat = "FormatText Event"
        tdbHPTransactions.Splits(0).DisplayColumns("Transaction Amount").DataColumn.NumberFormat = "Currency"

        'Turn on FetchStyle for P&L column to let us change the font color
        tdbHistPositions.Splits(0).DisplayColumns("Realized P/L").FetchStyle = True
        tdbHPTransactions.Splits(0).DisplayColumns("Transaction Amount").FetchStyle = True

        'Turn off FetchRowStyle since we don't use it to set the background as yellow
        tdbHistPositions.FetchRowStyles = False
        tdbHPTransactions.FetchRowStyles = True

        ' Binds the master grid to the view, not the table, so the account filter and sort apply
        ' to it.
        tdbHistPositions.SetDataBinding(mdvPositions, "", True)

        'Turn on hierarchical grid display...
        tdbHistPositions.ChildGrid = tdbHPTransactions
        ' The child grid is bound after ChildGrid is set. Its rows then follow whatever filter the
        ' selection handler puts on mdvTransactions.
        tdbHPTransactions.SetDataBinding(mdvTransactions, "", True)

    End Sub


    ''' <summary>
    ''' Counterpart to Initialize: persists column layout and both sort strings, then disposes and
    ''' clears all data objects. No other method may be called afterwards.
    ''' </summary>
    Friend Sub Terminate(ByVal oINI As VelnoMex.CIni)

        'Release the TDBGrid data source...
        VelnoMex.CGrid.SaveGrid(oINI, tdbHistPositions)
        VelnoMex.CGrid.SaveGrid(oINI, tdbHPTransactions)
        ' Saves the current view sort strings, including any set by header clicks, so Initialize
        ' restores them next time.
        oINI.SaveData( _
                INI_SECTION_SETTINGS, INI_ITEM_HIST_POSITIONS_SORT, _
                mdvPositions.Sort)
        oINI.SaveData( _
                INI_SECTION_SETTINGS, INI_ITEM_HIST_TRANSACTIONS_SORT, _
                mdvTransactions.Sort)

        ' Releases the tables, views and sorter. The grids stay bound to disposed views, so they
        ' must not be drawn or used again.
        mdtPositions.Dispose()
        mdvPositions.Dispose()
        mdtTransactions.Dispose()
        mdvTransactions.Dispose()
        moCustomSort.Dispose()
        mdtPositions = Nothing
        mdvPositions = Nothing
        mdtTransactions = Nothing
        mdvTransactions = Nothing
        moCustomSort = Nothing
        moGridPositions = Nothing
        moGridTransactions = Nothing

    End Sub


    ''' <summary>
    ''' Switches both views to one account. Calling it again with the same name does nothing.
    ''' </summary>
    Friend Sub ChangeAccount(ByVal oAccount As ZenveLor.IAccount)

        ' A repeat call would otherwise also throw away the current selection.
        If (msAccountName = oAccount.AccountName) Then Exit Sub

        msAccountName = oAccount.AccountName

        'Set the filters...
        mdvTransactions.RowFilter = "[Account Name] = '" & _
                SQLFixup(msAccountName) & "'"
        ' Both filters are set to the same text. This also replaces any per-position filter that
        ' the selection handler put on the transactions view.
        mdvPositions.RowFilter = mdvTransactions.RowFilter

        ' Clears the selection, because a selected index would point at a row of the previous
        ' account.
        moGridPositions.SelectRow(-1)

    End Sub


    ''' <summary>
    ''' Bulk load of positions and their transactions, with no check for existing rows. A position
    ''' whose key is already in the table makes Rows.Add throw ConstraintException, and the load
    ''' stops there.
    ''' </summary>
    Friend Sub AddHistPositions( _
                       ByVal colHistPositions As ZenveLor.IPositionHistCollection)

        Dim oPositionRow As DataRow
        Dim oTransRow As DataRow
        Dim oPosition As ZenveLor.IPosition
        Dim oPositionManager As ZenveLor.IPositionManager
        Dim oTransaction As ZenveLor.IPosition.TypePositionTransaction

        ' The collection holds one manager per entry, and each manager holds positions. Every
        ' position is added along with all its transactions.
        For Each oPositionManager In colHistPositions.Positions
            For Each oPosition In oPositionManager.Positions
                oPositionRow = mdtPositions.NewRow
                oPositionRow.Item("Account Name") = oPosition.AccountName
                oPositionRow.Item("Symbol") = oPosition.Symbol
                oPositionRow.Item("Country") = oPosition.Country
                oPositionRow.Item("Exchange") = oPosition.Exchange
                oPositionRow.Item("SymbolType") = oPosition.SymbolType
                ' Quantity stored is the largest net size reached, not a field of the position;
                ' see DetermineMaxQuantity.
                oPositionRow.Item("Quantity") = DetermineMaxQuantity(oPosition)
                oPositionRow.Item("Entry Date") = oPosition.EntryDate
                oPositionRow.Item("Exit Date") = oPosition.ExitDate
                oPositionRow.Item("Entry Price") = oPosition.EntryPrice
                oPositionRow.Item("Exit Price") = oPosition.ExitPrice
                oPositionRow.Item("Realized P/L") = oPosition.RealizedPL
                oPositionRow.Item("ManagerID") = oPosition.ManagerID
                oPositionRow.Item("Memo") = oPosition.Memo
                ' The position row is added before its transactions, but nothing in the schema
                ' enforces that order.
                mdtPositions.Rows.Add(oPositionRow)

                ' Each transaction copies the parent's eight key values, so later filters find it.
                For Each oTransaction In oPosition.Transactions
                    oTransRow = mdtTransactions.NewRow
                    oTransRow.Item("Account Name") = oPosition.AccountName
                    oTransRow.Item("Symbol") = oPosition.Symbol
                    oTransRow.Item("Country") = oPosition.Country
                    oTransRow.Item("Exchange") = oPosition.Exchange
                    oTransRow.Item("SymbolType") = oPosition.SymbolType
                    oTransRow.Item("Entry Date") = oPosition.EntryDate
                    oTransRow.Item("Exit Date") = oPosition.ExitDate
                    oTransRow.Item("Transaction Date") = oTransaction.dTransDate
                    oTransRow.Item("Order Action") = oTransaction.nOrderAction
                    oTransRow.Item("Order Type") = oTransaction.nOrderType
                    oTransRow.Item("Quantity") = oTransaction.fQuantity
                    oTransRow.Item("Price") = oTransaction.dPrice
                    oTransRow.Item("Commission") = oTransaction.dCommission
                    oTransRow.Item("Fees") = oTransaction.dFees
                    oTransRow.Item("Transaction Amount") = oTransaction.dAmount
                    oTransRow.Item("ManagerID") = oPosition.ManagerID
                    oTransRow.Item("MultiLeg") = oTransaction.bMultiLeg
                    mdtTransactions.Rows.Add(oTransRow)
                Next

            Next
        Next

    End Sub


    ''' <summary>
    ''' Adds one position and its transactions, but only if no row with the same eight-column key
    ''' exists yet. An existing position is left untouched, transactions included.
    ''' </summary>
    Friend Sub AddHistPosition( _
                       ByVal oPosition As ZenveLor.IPosition)

        Dim oTempView As DataView
        Dim oPositionRow As DataRow
        Dim bChildState As Boolean

        'Create a temp view to check if the position is already in
        '  the position table...
        oTempView = New DataView(mdtPositions)
        ' The key filter uses the same text format as the selection filter: SQLFixup on text
        ' values, and the round-trip "o" date format in the table's locale.
        oTempView.RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' " & _
                "AND [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' " & _
                "AND [Country] = '" & SQLFixup(oPosition.Country) & "' " & _
                "AND [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' " & _
                "AND [SymbolType] = " & oPosition.SymbolType & " " & _
                "AND [Entry Date] = '" & _
                        String.Format(mdtPositions.Locale, "{0:o}", oPosition.EntryDate) & "' " & _
                "AND [Exit Date] = '" & _
                        String.Format(mdtPositions.Locale, "{0:o}", oPosition.ExitDate) & "' " & _
                "AND [ManagerID] = '" & SQLFixup(oPosition.ManagerID) & "'"
        ' The temp view keeps the primary key from being violated; a duplicate never reaches
        ' Rows.Add.
        If oTempView.Count = 0 Then
            oPositionRow = mdtPositions.NewRow
            oPositionRow.Item("Account Name") = oPosition.AccountName
            oPositionRow.Item("Symbol") = oPosition.Symbol
            oPositionRow.Item("Country") = oPosition.Country
            oPositionRow.Item("Exchange") = oPosition.Exchange
            oPositionRow.Item("SymbolType") = oPosition.SymbolType
            oPositionRow.Item("Quantity") = DetermineMaxQuantity(oPosition)
            oPositionRow.Item("Entry Date") = oPosition.EntryDate
            oPositionRow.Item("Exit Date") = oPosition.ExitDate
            oPositionRow.Item("Entry Price") = oPosition.EntryPrice
            oPositionRow.Item("Exit Price") = oPosition.ExitPrice
            oPositionRow.Item("Realized P/L") = oPosition.RealizedPL
            oPositionRow.Item("ManagerID") = oPosition.ManagerID
            oPositionRow.Item("Memo") = oPosition.Memo

            ' Layout is suspended while the row is added, and the Finally block restores scroll
            ' position and child expansion even if Add throws.
            Me.tdbHistPositions.SuspendLayout()
            Try
                ' Remembers whether the child grid was open, because adding rows to the bound view
                ' can collapse it.
                bChildState = Me.tdbHistPositions.ChildGrid.Visible
                mdtPositions.Rows.Add(oPositionRow)
            Finally
                ' Restores the user's last vertical scroll position only when it still fits the
                ' bar's current range.
                If (mnPVScrollValue >= moPVScrollBar.Minimum) AndAlso
                        (mnPVScrollValue <= moPVScrollBar.Maximum) Then
                    moPVScrollBar.Value = mnPVScrollValue
                End If
                ' Reopens the child grid if it was open before the change.
                If bChildState Then
                    Me.tdbHistPositions.ExpandChild()
                End If
                Me.tdbHistPositions.ResumeLayout()
            End Try

            ' Adds the position's transactions only on this insert path; when the position already
            ' exists nothing is added.
            AddTransactions(oPosition)

        End If

    End Sub


    ''' <summary>
    ''' Refreshes the non-key columns of an existing position and then replaces its transactions.
    ''' </summary>
    Friend Sub UpdateHistPosition( _
                       ByVal oPosition As ZenveLor.IPosition)

        Dim oTempView As DataView
        Dim oRowView As DataRowView
        Dim bChildState As Boolean

        'Create a temp view to find the position in the position table...
        oTempView = New DataView(mdtPositions)
        ' The position is found by its full key, ManagerID included. If nothing
        ' matches, nothing is added. The dates written back equal the ones matched, so the row's
        ' key does not change.
        oTempView.RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' " & _
                "AND [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' " & _
                "AND [Country] = '" & SQLFixup(oPosition.Country) & "' " & _
                "AND [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' " & _
                "AND [SymbolType] = " & oPosition.SymbolType & " " & _
                "AND [Entry Date] = '" & _
                        String.Format(mdtPositions.Locale, "{0:o}", oPosition.EntryDate) & "' " & _
                "AND [Exit Date] = '" & _
                        String.Format(mdtPositions.Locale, "{0:o}", oPosition.ExitDate) & "' " & _
                "AND [ManagerID] = '" & SQLFixup(oPosition.ManagerID) & "'"
        ' Only the first match is written. Under the primary key there can be at most one.
        If oTempView.Count > 0 Then
            oRowView = oTempView.Item(0)
            Me.tdbHistPositions.SuspendLayout()
            Try
                bChildState = Me.tdbHistPositions.ChildGrid.Visible
                ' Quantity is recomputed from the current transactions, so it follows any new
                ' fills.
                oRowView.Item("Quantity") = DetermineMaxQuantity(oPosition)
                oRowView.Item("Entry Date") = oPosition.EntryDate
                oRowView.Item("Exit Date") = oPosition.ExitDate
                oRowView.Item("Entry Price") = oPosition.EntryPrice
                oRowView.Item("Exit Price") = oPosition.ExitPrice
                oRowView.Item("Realized P/L") = oPosition.RealizedPL
                oRowView.Item("Memo") = oPosition.Memo
            Finally
                If (mnPVScrollValue >= moPVScrollBar.Minimum) AndAlso
                        (mnPVScrollValue <= moPVScrollBar.Maximum) Then
                    moPVScrollBar.Value = mnPVScrollValue
                End If
                If bChildState Then
                    Me.tdbHistPositions.ExpandChild()
                End If
                Me.tdbHistPositions.ResumeLayout()
            End Try

            ' Replaces the transactions: AddTransactions deletes all rows with this key and then
            ' adds the position's current list.
            AddTransactions(oPosition)

        End If

    End Sub


    ''' <summary>
    ''' Deletes a position and its transactions. Either date is left out of the match when it is not
    ''' after the cutoff in the check, so a position with no entry date matches rows with any entry
    ''' date.
    ''' </summary>
    Friend Sub RemoveHistPosition( _
                       ByVal oPosition As ZenveLor.IPosition)

        Dim oPositionView As DataView
        Dim oTransView As DataView

        oPositionView = New DataView(mdtPositions)
        oTransView = New DataView(mdtTransactions)

        ' The Exit Date clause ends without a trailing space, while the ManagerID clause starts
        ' with one, so the text stays valid whether or not the date clauses are present.
        oPositionView.RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' " & _
                "AND [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' " & _
                "AND [Country] = '" & SQLFixup(oPosition.Country) & "' " & _
                "AND [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' " & _
                "AND [SymbolType] = " & oPosition.SymbolType & " " & _
                CStr(IIf(oPosition.EntryDate > #1/1/1970#, _
                    "AND [Entry Date] = '" & _
                            String.Format(mdtPositions.Locale, "{0:o}", oPosition.EntryDate) & "' ", _
                    "")) & _
                CStr(IIf(oPosition.ExitDate > #1/1/1970#, _
                    "AND [Exit Date] = '" & _
                            String.Format(mdtPositions.Locale, "{0:o}", oPosition.ExitDate) & "'", _
                    "")) & _
                " AND [ManagerID] = '" & SQLFixup(oPosition.ManagerID) & "'"

        ' Built with the same pieces as the position filter, so it matches the same key, with the
        ' same dropped dates.
        oTransView.RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' " & _
                "AND [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' " & _
                "AND [Country] = '" & SQLFixup(oPosition.Country) & "' " & _
                "AND [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' " & _
                "AND [SymbolType] = " & oPosition.SymbolType & " " & _
                CStr(IIf(oPosition.EntryDate > #1/1/1970#, _
                    "AND [Entry Date] = '" & _
                            String.Format(mdtTransactions.Locale, "{0:o}", oPosition.EntryDate) & "' ", _
                    "")) & _
                CStr(IIf(oPosition.ExitDate > #1/1/1970#, _
                    "AND [Exit Date] = '" & _
                            String.Format(mdtTransactions.Locale, "{0:o}", oPosition.ExitDate) & "'", _
                    "")) & _
                " AND [ManagerID] = '" & SQLFixup(oPosition.ManagerID) & "'"

        'If transaction table is visible, collapse before removing tables...
        If (Me.tdbHistPositions.ChildGrid.Visible) AndAlso (StrComp(mdvTransactions.RowFilter, oTransView.RowFilter, CompareMethod.Text) = 0) Then
            ' The child grid is collapsed first, but only when it is open and its filter is
            ' textually identical, ignoring case, to this one. That happens when this position is
            ' the selected one and both dates were included.
            Me.tdbHistPositions.CollapseChild()
        End If

        If oPositionView.Count > 0 Then
            Me.tdbHistPositions.SuspendLayout()
            Try
                ' Delete(0) removes the row from the filtered view each time, so Count drops by
                ' one per pass until none match.
                While oPositionView.Count > 0
                    oPositionView.Delete(0)
                End While
            Finally
                If (mnPVScrollValue >= moPVScrollBar.Minimum) AndAlso
                        (mnPVScrollValue <= moPVScrollBar.Maximum) Then
                    moPVScrollBar.Value = mnPVScrollValue
                End If
                Me.tdbHistPositions.ResumeLayout()
            End Try
        End If

        ' Transactions are deleted even when no position row matched. Their scroll position is
        ' restored through the transaction bar's saved value.
        If oTransView.Count > 0 Then
            Me.tdbHPTransactions.SuspendLayout()
            Try
                While oTransView.Count > 0
                    oTransView.Delete(0)
                End While
            Finally
                If (mnTVScrollValue >= moTVScrollBar.Minimum) AndAlso
                        (mnTVScrollValue <= moTVScrollBar.Maximum) Then
                    moTVScrollBar.Value = mnTVScrollValue
                End If
                Me.tdbHPTransactions.ResumeLayout()
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Deletes every position and transaction of one account, using an account-only filter on both
    ''' tables.
    ''' </summary>
    Friend Sub RemoveByAccount(ByVal sAccountName As String)

        Dim oPositionView As DataView
        Dim oTransView As DataView

        oPositionView = New DataView(mdtPositions)
        oTransView = New DataView(mdtTransactions)

        ' The same filter text is put on both temp views, because both tables have an Account Name
        ' column.
        oPositionView.RowFilter = "[Account Name] = '" & SQLFixup(sAccountName) & "'"
        oTransView.RowFilter = oPositionView.RowFilter

        'If transaction table is visible, collapse before removing tables...
        If (Me.tdbHistPositions.ChildGrid.Visible) AndAlso (InStr(mdvTransactions.RowFilter, oPositionView.RowFilter, CompareMethod.Text) > 0) Then
            ' InStr matches when the child filter contains the account clause. This covers both
            ' the account-only filter and a selection filter, which starts with that clause.
            Me.tdbHistPositions.CollapseChild()
        End If

        If oPositionView.Count > 0 Then
            Me.tdbHistPositions.SuspendLayout()
            Try
                While oPositionView.Count > 0
                    oPositionView.Delete(0)
                End While
            Finally
                If (mnPVScrollValue >= moPVScrollBar.Minimum) AndAlso
                        (mnPVScrollValue <= moPVScrollBar.Maximum) Then
                    moPVScrollBar.Value = mnPVScrollValue
                End If
                Me.tdbHistPositions.ResumeLayout()
            End Try
        End If

        If oTransView.Count > 0 Then
            Me.tdbHPTransactions.SuspendLayout()
            Try
                While oTransView.Count > 0
                    oTransView.Delete(0)
                End While
            Finally
                If (mnTVScrollValue >= moTVScrollBar.Minimum) AndAlso
                        (mnTVScrollValue <= moTVScrollBar.Maximum) Then
                    moTVScrollBar.Value = mnTVScrollValue
                End If
                Me.tdbHPTransactions.ResumeLayout()
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Makes the transaction rows for one position match its current Transactions list: first every
    ''' row with the position's key is deleted, then each transaction is added again.
    ''' </summary>
    Private Sub AddTransactions( _
                       ByVal oPosition As ZenveLor.IPosition)

        Dim oTransView As DataView
        Dim oTransRow As DataRow
        Dim oTransaction As ZenveLor.IPosition.TypePositionTransaction

        'Remove existing transactions...
        oTransView = New DataView(mdtTransactions)
        ' Same eight-column key as in AddHistPosition and UpdateHistPosition. Both dates are
        ' always included here, unlike in RemoveHistPosition.
        oTransView.RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' " & _
                "AND [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' " & _
                "AND [Country] = '" & SQLFixup(oPosition.Country) & "' " & _
                "AND [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' " & _
                "AND [SymbolType] = " & oPosition.SymbolType & " " & _
                "AND [Entry Date] = '" & _
                        String.Format(mdtTransactions.Locale, "{0:o}", oPosition.EntryDate) & "' " & _
                "AND [Exit Date] = '" & _
                        String.Format(mdtTransactions.Locale, "{0:o}", oPosition.ExitDate) & "' " & _
                "AND [ManagerID] = '" & SQLFixup(oPosition.ManagerID) & "'"
        ' Deleting first means repeated calls for the same position don't pile up duplicate
        ' transaction rows, since that table has no primary key.
        If oTransView.Count > 0 Then
            Me.tdbHPTransactions.SuspendLayout()
            Try
                While oTransView.Count > 0
                    oTransView.Delete(0)
                End While
            Finally
                If (mnTVScrollValue >= moTVScrollBar.Minimum) AndAlso
                        (mnTVScrollValue <= moTVScrollBar.Maximum) Then
                    moTVScrollBar.Value = mnTVScrollValue
                End If
                Me.tdbHPTransactions.ResumeLayout()
            End Try
        End If

        ' With no transactions, the position is simply left with none after the deletion above.
        If oPosition.NumTransactions > 0 Then
            Me.tdbHPTransactions.SuspendLayout()
            Try
                For Each oTransaction In oPosition.Transactions
                    oTransRow = mdtTransactions.NewRow
                    oTransRow.Item("Account Name") = oPosition.AccountName
                    oTransRow.Item("Symbol") = oPosition.Symbol
                    oTransRow.Item("Country") = oPosition.Country
                    oTransRow.Item("Exchange") = oPosition.Exchange
                    oTransRow.Item("SymbolType") = oPosition.SymbolType
                    oTransRow.Item("Entry Date") = oPosition.EntryDate
                    oTransRow.Item("Exit Date") = oPosition.ExitDate
                    oTransRow.Item("Transaction Date") = oTransaction.dTransDate
                    oTransRow.Item("Order Action") = oTransaction.nOrderAction
                    oTransRow.Item("Order Type") = oTransaction.nOrderType
                    oTransRow.Item("Quantity") = oTransaction.fQuantity
                    oTransRow.Item("Price") = oTransaction.dPrice
                    oTransRow.Item("Commission") = oTransaction.dCommission
                    oTransRow.Item("Fees") = oTransaction.dFees
                    oTransRow.Item("Transaction Amount") = oTransaction.dAmount
                    oTransRow.Item("ManagerID") = oPosition.ManagerID
                    oTransRow.Item("MultiLeg") = oTransaction.bMultiLeg
                    mdtTransactions.Rows.Add(oTransRow)
                Next
            Finally
                If (mnTVScrollValue >= moTVScrollBar.Minimum) AndAlso
                        (mnTVScrollValue <= moTVScrollBar.Maximum) Then
                    moTVScrollBar.Value = mnTVScrollValue
                End If
                Me.tdbHPTransactions.ResumeLayout()
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Walks the transactions in order, keeping a running net quantity, and returns the value of
    ''' largest magnitude reached before the position goes flat. The sign is kept, so short
    ''' positions give a negative result.
    ''' </summary>
    Private Function DetermineMaxQuantity( _
                       ByVal oPosition As ZenveLor.IPosition) As Single

        Dim nIndex As Integer
        Dim fMax As Single
        Dim fSum As Single

        ' fMax is left at its default of 0, so a position with no transactions returns 0.
        fSum = 0
        For nIndex = 0 To (oPosition.NumTransactions - 1)
            fSum += oPosition.Transactions(nIndex).fQuantity
            ' Compares magnitudes but stores the signed sum. For -100, -100, +200 the sums are
            ' -100, -200, 0, and the result is -200.
            If (Math.Abs(fSum) > Math.Abs(fMax)) Then
                fMax = fSum
            End If
            ' Stops at the first return to zero, so later trades are ignored. For +10, -10, +50
            ' the result is 10, not 50.
            If (fSum = 0) Then
                Exit For
            End If
        Next

        ' For +100, +50, -150 the sums are 100, 150, 0, giving 150.
        Return fMax

    End Function


End Class
