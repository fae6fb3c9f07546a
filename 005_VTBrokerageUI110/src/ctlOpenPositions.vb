' Shows a trading account's open positions in up to three linked grids: an optional grouping grid
' (by option underlier, basket or throttle trade), the positions grid, and a transactions grid for
' the selected position. The host calls Initialize first, then ChangeAccount and the Add, Update
' and Remove methods to feed rows, and Terminate last, which saves layouts and sorts to the INI
' file and releases the tables. Data lives in three DataTables, each shown through a DataView;
' selecting a row in one grid rewrites the RowFilter of the view beneath it. Grouping rows are
' never fed directly: UpdateGrouping rebuilds them from the positions table and
' UpdateGroupedFields recomputes their totals. User commands either raise events for the host or
' call the broker and trade plan manager directly.
Imports ZenveLor
Imports VelnoMex
Imports SyvaNo

Friend Class ctlOpenPositions
    Inherits ctlBase


#Region "Constants"

    ''' <summary>
    ''' The INI section and keys under which Initialize reads, and Terminate writes, the sort
    ''' strings of the three DataViews; changing them makes previously saved sorts unreachable.
    ''' </summary>
    Private Const INI_SECTION_SETTINGS As String = "OpenPositions Control Settings"
    Private Const INI_ITEM_OPEN_GROUPINGS_SORT As String = "OpenPositions Grouping Sort"
    Private Const INI_ITEM_OPEN_POSITIONS_SORT As String = "OpenPositions Sort"
    Private Const INI_ITEM_OPEN_TRANSACTIONS_SORT As String = "OpenPositions Transactions Sort"

    ''' <summary>
    ''' GROUPINGS_TABLE names both the grouping table and its group-name column, yet several
    ''' RowFilter strings spell that column as [Grouping] literally, so changing the constant alone
    ''' would break those filters.
    ''' </summary>
    Private Const GROUPINGS_TABLE As String = "Grouping"
    Private Const POSITIONS_TABLE As String = "Positions"
    Private Const TRANSACTIONS_TABLE As String = "Transactions"

#End Region

#Region "Events"

    ''' <summary>
    ''' These events carry values read from the selected positions row, and the host performs the
    ''' actual open, edit, close or chart action. The RaiseEvent calls in this class that have a
    ''' bHistorical argument all pass False.
    ''' </summary>
    Friend Event OnOpenPosition(ByVal sAccountName As String, ByVal bHistorical As Boolean)
    Friend Event OnEditPosition(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)
    Friend Event OnClosePosition(ByVal sAccountName As String, ByVal sManagerID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Friend Event OnCloseAllPositions()
    Friend Event OnCloseAllPositionsByAcct(ByVal sAccountName As String)
    Friend Event OnPositionUpdated(ByVal oPosition As IPosition, ByVal bHistorical As Boolean)
    Friend Event OnPositionRemoved(ByVal oPosition As IPosition, ByVal bHistorical As Boolean, ByVal bConfirm As Boolean)
    Friend Event OnChartSymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

#End Region

#Region "Member variables"

    ''' <summary>
    ''' Wrappers around the three C1 grids, created in InitializeGrids; WithEvents lets their
    ''' SelectionChanged events drive the master/detail filtering below.
    ''' </summary>
    Private WithEvents moGridGrouping As CGrid
    Private WithEvents moGridPositions As CGrid
    Private WithEvents moGridTransactions As CGrid
    ''' <summary>
    ''' The grids' own built-in scroll bars, taken from their Controls collections in Initialize so
    ''' that their Scroll events can be tracked here.
    ''' </summary>
    Private WithEvents moPHScrollBar As HScrollBar
    Private WithEvents moPVScrollBar As VScrollBar
    Private WithEvents moTHScrollBar As HScrollBar
    Private WithEvents moTVScrollBar As VScrollBar
    ''' <summary>
    ''' moBroker is used for closing positions by underlier and as the broker key passed to the
    ''' trade plan manager for basket and throttle lookups.
    ''' </summary>
    Private moBroker As IBrokerClient
    Private moOTUtility As IOTUtility
    Private moTradePlanManager As ITradePlanManager
    ''' <summary>
    ''' Each table holds rows for all accounts; its DataView adds the account or selection filter
    ''' plus the user's sort, and the grid binds to the view, not to the table.
    ''' </summary>
    Private mdtGrouping As DataTable
    Private mdvGrouping As DataView
    Private mdtPositions As DataTable
    Private mdvPositions As DataView
    Private mdtTransactions As DataTable
    Private mdvTransactions As DataView
    ''' <summary>
    ''' Turns column header clicks into DataView sort strings and keeps the header sort marks in
    ''' step with them.
    ''' </summary>
    Private moCustomSort As CCustomSort
    ''' <summary>
    ''' Current account, set by ChangeAccount; used in the account filters and passed to the open,
    ''' close-all, basket, throttle and option close commands.
    ''' </summary>
    Private msAccountName As String
    ''' <summary>
    ''' When True the open and edit commands are hidden or disabled, the Memo column is hidden and
    ''' the Fees column is shown.
    ''' </summary>
    Private mbVirtualBroker As Boolean
    ''' <summary>
    ''' mnPVScrollValue and mnTVScrollValue are recorded by the Scroll handlers and written back
    ''' into the vertical bars after rows are added or deleted, so the grids keep their scroll
    ''' position across data changes.
    ''' </summary>
    Private mnGVScrollValue As Integer
    Private mnGHScrollValue As Integer
    Private mnPVScrollValue As Integer
    Private mnPHScrollValue As Integer
    Private mnTVScrollValue As Integer
    Private mnTHScrollValue As Integer

#End Region

#Region "Member Objects"

    Public Sub New()
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    Protected Overrides Sub TranslateForm()

        ' The ampersand in each caption marks the keyboard access letter of the button.
        cmdOpenPosition.Text = TL("&Open Position")
        cmdEditPosition.Text = TL("&Edit Position")
        cmdClosePosition.Text = TL("&Close Position")
        ttMain.SetToolTip(tdbOpenPositions, TL("Open Positions"))

    End Sub

    Private Sub ctlOpenPositions_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        Dim sNativeError As String = String.Empty

        Try
            ' Repaints the positions grid each time the control's visibility changes.
            tdbOpenPositions.Refresh()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            ' The When filter runs before the stack unwinds, so FilterNativeException can fill
            ' sNativeError with native details for the log; an exception it rejects is not caught
            ' here and propagates. The event handlers in this class share this pattern.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub cmdOpenPosition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPositionsOpen.Click, cmdOpenPosition.Click

        Dim sNativeError As String = String.Empty

        Try
            ' Opening a position needs no selected row; only the current account is passed on.
            RaiseEvent OnOpenPosition(msAccountName, False)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub cmdEditPosition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPositionsEdit.Click, cmdEditPosition.Click

        Dim nIndex As Integer
        Dim oPosition As IPosition

        Dim sNativeError As String = String.Empty

        Try
            Dim oNewPositionForm As New frmNewPosition

            ' SelectedRows holds row indices of the grid, which is bound to mdvPositions, so the
            ' index addresses the row in the view's current filter and sort order.
            If tdbOpenPositions.SelectedRows.Count > 0 Then
                nIndex = tdbOpenPositions.SelectedRows(0)
                ' Only the key fields plus entry date, entry price and manager ID are copied into
                ' a new CPosition; the host receives this partly filled object rather than the
                ' broker's own position.
                oPosition = New CPosition
                With oPosition
                    .Symbol = mdvPositions.Item(nIndex)("Symbol")
                    .Country = mdvPositions.Item(nIndex)("Country")
                    .Exchange = mdvPositions.Item(nIndex)("Exchange")
                    .SymbolType = mdvPositions.Item(nIndex)("SymbolType")
                    .AccountName = mdvPositions.Item(nIndex)("Account Name")
                    .EntryDate = mdvPositions.Item(nIndex)("Entry Date")
                    .EntryPrice = mdvPositions.Item(nIndex)("Entry Price")
                    .ManagerID = mdvPositions.Item(nIndex)("ManagerID")
                End With

                RaiseEvent OnEditPosition(oPosition, False)
            Else
                MsgBox(TL("Select a position to edit."), MsgBoxStyle.Information, TL("Edit Position"))
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub cmdClosePosition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPositionsClose.Click, cmdClosePosition.Click

        Dim nIndex As Integer
        Dim sManagerID As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim sAccountName As String

        Dim sNativeError As String = String.Empty

        Try
            ' Without a selection the user is told to pick a row and no event is raised.
            If tdbOpenPositions.SelectedRows.Count > 0 Then
                nIndex = tdbOpenPositions.SelectedRows(0)
                ' The account comes from the selected row itself, not from msAccountName.
                sManagerID = mdvPositions.Item(nIndex)("ManagerID")
                sSymbol = mdvPositions.Item(nIndex)("Symbol")
                sAccountName = mdvPositions.Item(nIndex)("Account Name")
                sCountry = mdvPositions.Item(nIndex)("Country")
                sExchange = mdvPositions.Item(nIndex)("Exchange")
                ' SymbolType is stored as Int16 in the table and cast back to the enum for the
                ' event.
                nSymbolType = CType(mdvPositions.Item(nIndex)("SymbolType"), enuSymbolType)

                RaiseEvent OnClosePosition(sAccountName, sManagerID, sSymbol, sCountry, sExchange, nSymbolType)
            Else
                MsgBox(TL("Select a position to close."), MsgBoxStyle.Information, TL("Close Position"))
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub mnuPositionsCloseAllByAcct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPositionsCloseAllByAcct.Click

        Dim sNativeError As String = String.Empty

        Try
            ' Acts on the current account as a whole; the selected row plays no part.
            RaiseEvent OnCloseAllPositionsByAcct(msAccountName)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub mnuCloseBasket_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseBasket.Click

        Dim nIndex As Integer
        Dim sGrouping As String

        Dim sNativeError As String = String.Empty

        Try
            ' Exactly one grouping row is required, because a single group name is passed to
            ' CloseBasket.
            If tdbOPGrouping.SelectedRows.Count <> 1 Then
                MsgBox(TL("Select one basket to close."), MsgBoxStyle.Information, TL("Close Basket"))
                Exit Sub
            End If

            nIndex = tdbOPGrouping.SelectedRows(0)
            ' mnuCloseBasket is only visible in basket mode (SetGrouping), so this group name
            ' comes from the Basket column of the positions table.
            sGrouping = mdvGrouping.Item(nIndex)(GROUPINGS_TABLE)

            ' Here False goes with the selected group name; the close-all handler passes True with
            ' "All Baskets".
            moTradePlanManager.CloseBasket(False, sGrouping, msAccountName)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub mnuCloseAllBaskets_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseAllBaskets.Click

        Dim sNativeError As String = String.Empty

        Try
            moTradePlanManager.CloseBasket(True, "All Baskets", msAccountName)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub mnuCloseOptionTrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseOptionTrade.Click

        Dim nIndex As Integer
        Dim nResponse As Integer

        Dim sNativeError As String = String.Empty
        Dim sError As String

        Try
            ' Exactly one grouping row is required; its underlier fields identify what to close.
            If tdbOPGrouping.SelectedRows.Count <> 1 Then
                MsgBox(TL("Select a position to close."), MsgBoxStyle.Information, TL("Close Option Position"))
                Exit Sub
            End If

            nIndex = tdbOPGrouping.SelectedRows(0)

            ' Confirmation names the underlier of the selected group; any answer but Yes ends the
            ' command.
            nResponse = MsgBox(TL("Are you sure you want to close the positions for '%1'?", mdvGrouping.Item(nIndex)("UnderlierSymbol")), MsgBoxStyle.YesNo, TL("Confirm Position Closure"))
            If nResponse <> MsgBoxResult.Yes Then
                Exit Sub
            End If

            ' CloseEntirePosition receives the underlier's symbol, country, exchange and type from
            ' the grouping row; when it returns False, the text it left in sError is shown as is.
            If Not moBroker.CloseEntirePosition(msAccountName, mdvGrouping.Item(nIndex)("UnderlierSymbol"), mdvGrouping.Item(nIndex)("UnderlierCountry"), mdvGrouping.Item(nIndex)("UnderlierExchange"), mdvGrouping.Item(nIndex)("UnderlierSymbolType"), False, sError) Then
                MsgBox(sError, MsgBoxStyle.OkOnly, "Error")
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub mnuCloseAllOptionTrades_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseAllOptionTrades.Click

        Dim nIndex As Integer
        Dim nResponse As Integer
        Dim sError As String

        Dim sNativeError As String = String.Empty

        Try
            Dim sSymbolList As String = ""

            ' With no grouping rows there is nothing to list, and the Substring below would throw
            ' on an empty string, whose length minus two is negative.
            If mdvGrouping.Count = 0 Then
                MsgBox("No symbols to close", MsgBoxStyle.OkOnly, "No symbols to close")
                Exit Sub
            End If

            ' Builds a comma-separated list from the grouping view, so only rows passing its
            ' current filter are included: rows A and B give "A, B, ", and the Substring then
            ' trims the trailing two characters to "A, B".
            For nIndex = 0 To mdvGrouping.Count - 1
                sSymbolList = sSymbolList & mdvGrouping.Item(nIndex)("UnderlierSymbol") & ", "
            Next
            sSymbolList = sSymbolList.Substring(0, sSymbolList.Length - 2)

            ' YesNoCancel is used, but No and Cancel both end the command without closing
            ' anything.
            nResponse = MsgBox(TL("Are you sure you want to close all the positions for '%1'?", sSymbolList), MsgBoxStyle.YesNoCancel, TL("Confirm Position Closure"))
            If nResponse <> MsgBoxResult.Yes Then
                Exit Sub
            End If

            ' Each underlier is closed by its own call; a failure shows its message and the loop
            ' carries on with the next row.
            For nIndex = 0 To mdvGrouping.Count - 1
                If Not moBroker.CloseEntirePosition(msAccountName, mdvGrouping.Item(nIndex)("UnderlierSymbol"), mdvGrouping.Item(nIndex)("UnderlierCountry"), mdvGrouping.Item(nIndex)("UnderlierExchange"), mdvGrouping.Item(nIndex)("UnderlierSymbolType"), False, sError) Then
                    MsgBox(sError, MsgBoxStyle.OkOnly, "Error")
                End If
            Next nIndex
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub mnuCloseThrottleTrade_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseThrottleTrade.Click

        Dim nIndex As Integer
        Dim sGrouping As String

        Dim sNativeError As String = String.Empty

        Try
            ' Exactly one grouping row is required, because a single throttle name is passed on.
            If tdbOPGrouping.SelectedRows.Count <> 1 Then
                MsgBox(TL("Select one throttle trade to close."), MsgBoxStyle.Information, TL("Close Throttle Trade"))
                Exit Sub
            End If

            nIndex = tdbOPGrouping.SelectedRows(0)
            ' mnuCloseThrottleTrade is only visible in throttle mode, so this group name comes
            ' from the Throttle column.
            sGrouping = mdvGrouping.Item(nIndex)(GROUPINGS_TABLE)

            moTradePlanManager.CloseThrottleTrades(False, sGrouping, msAccountName)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub mnuCloseAllThrottleTrades_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCloseAllThrottleTrades.Click

        Dim sNativeError As String = String.Empty

        Try
            ' True goes with an empty name here, whereas the single-trade handler passes False
            ' with the selected name.
            moTradePlanManager.CloseThrottleTrades(True, "", msAccountName)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
    Private Sub optDisplayAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDisplayAll.CheckedChanged

        Dim sNativeError As String = String.Empty

        Try
            ' Changing a radio button raises CheckedChanged on both the button turned off and the
            ' one turned on, so SetGrouping runs twice per switch and the second run sees the
            ' final state.
            SetGrouping()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub optDisplayOptions_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDisplayOptions.CheckedChanged

        Dim sNativeError As String = String.Empty

        Try
            SetGrouping()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub optDisplayBasket_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDisplayBasket.CheckedChanged

        Dim sNativeError As String = String.Empty

        Try
            SetGrouping()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub optDisplayThrottle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optDisplayThrottle.CheckedChanged

        Dim sNativeError As String = String.Empty

        Try
            SetGrouping()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub moGridGrouping_SelectionChanged() Handles moGridGrouping.SelectionChanged

        Dim nIndex As Integer
        Dim oRow As DataRowView
        Dim sGroupField As String

        Dim sNativeError As String = String.Empty

        Try
            ' The single-row close commands of the grouping menu are enabled only when exactly one
            ' group is selected.
            mnuCloseOptionTrade.Enabled = tdbOPGrouping.SelectedRows.Count = 1
            mnuCloseBasket.Enabled = tdbOPGrouping.SelectedRows.Count = 1
            mnuCloseThrottleTrade.Enabled = tdbOPGrouping.SelectedRows.Count = 1

            ' There is nothing to filter without a selection or in Display All mode, where
            ' GetGroupField returns an empty name.
            If tdbOPGrouping.SelectedRows.Count <= 0 Then Exit Sub
            sGroupField = GetGroupField()
            If sGroupField.Length = 0 Then Exit Sub

            nIndex = tdbOPGrouping.SelectedRows(0)
            ' Guards against an index beyond the view, for example after the grouping table was
            ' rebuilt under a stale selection.
            If nIndex < 0 Or nIndex >= mdvGrouping.Count Then Exit Sub

            oRow = mdvGrouping.Item(nIndex)

            ' Shows only the positions of the selected group's account whose group column equals
            ' the group name; in basket mode, group B1 of account X gives [Account Name] = 'X' AND
            ' [Basket] = 'B1'.
            mdvPositions.RowFilter = "[Account Name] = '" & SQLFixup(oRow("Account Name")) & "' AND [" & sGroupField & "] = '" & SQLFixup(oRow(GROUPINGS_TABLE)) & "'"
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub moGridPositions_SelectionChanged() Handles moGridPositions.SelectionChanged

        Dim nIndex As Integer
        Dim oRow As DataRowView

        Dim sNativeError As String = String.Empty

        Try
            ' Edit also needs a non-virtual broker, while close only needs a selection.
            cmdEditPosition.Enabled = tdbOpenPositions.SelectedRows.Count <> 0 And Not mbVirtualBroker
            cmdClosePosition.Enabled = tdbOpenPositions.SelectedRows.Count <> 0

            ' With no selection the transactions view keeps its previous filter.
            If tdbOpenPositions.SelectedRows.Count <= 0 Then Exit Sub

            nIndex = tdbOpenPositions.SelectedRows(0)
            If nIndex < 0 Or nIndex >= mdvPositions.Count Then Exit Sub

            oRow = mdvPositions.Item(nIndex)

            ' The transactions filter repeats the five primary-key columns of the positions row,
            ' with SymbolType written as a bare number since the column is Int16.
            ' RemoveOpenPosition builds an identical string and compares it with this one, so the
            ' two formats must stay the same.
            mdvTransactions.RowFilter = "[Account Name] = '" & SQLFixup(oRow("Account Name")) & "' AND [Symbol] = '" & SQLFixup(oRow("Symbol")) & "' AND [Country] = '" & SQLFixup(oRow("Country")) & "' AND [Exchange] = '" & SQLFixup(oRow("Exchange")) & "' AND [SymbolType] = " & CInt(oRow("SymbolType"))
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOPGrouping_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tdbOPGrouping.VisibleChanged

        Dim sNativeError As String = String.Empty

        Try
            ' When the grid is hidden its row selection is cleared, so commands that read
            ' SelectedRows cannot act on a row the user no longer sees; the Nothing check covers
            ' visibility changes before InitializeGrids has created the wrapper.
            If Not moGridGrouping Is Nothing AndAlso Not tdbOPGrouping.Visible Then
                moGridGrouping.ClearRowSelections()
                moGridGrouping.UpdateRowSelections(True)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOpenPositions_VisibleChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tdbOpenPositions.VisibleChanged

        Dim sNativeError As String = String.Empty

        Try
            ' Same rule as for the grouping grid: hiding the positions grid clears its selection.
            If Not moGridPositions Is Nothing AndAlso Not tdbOpenPositions.Visible Then
                moGridPositions.ClearRowSelections()
                moGridPositions.UpdateRowSelections(True)
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub


    Private Sub tdbOPGrouping_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbOPGrouping.MouseUp

        Dim sNativeError As String = String.Empty

        Try
            ' The grouping context menu appears only when a row is selected, so its single-row
            ' commands have something to act on.
            If tdbOPGrouping.SelectedRows.Count = 0 Then Exit Sub

            If e.Button = Windows.Forms.MouseButtons.Right Then
                mnuGrouping.Show(tdbOPGrouping, New Point(e.X, e.Y))
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOpenPositions_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbOpenPositions.MouseUp

        Dim sNativeError As String = String.Empty

        Try
            If e.Button = Windows.Forms.MouseButtons.Right Then
                ' Open is hidden for a virtual broker; close needs a selection, and edit needs
                ' both a selection and a non-virtual broker.
                mnuPositionsOpen.Visible = Not mbVirtualBroker
                mnuPositionsClose.Visible = tdbOpenPositions.SelectedRows.Count > 0
                mnuPositionsEdit.Visible = tdbOpenPositions.SelectedRows.Count > 0 And Not mbVirtualBroker
                ' The close-all-by-account item and its separator appear only in Display All mode
                ' and only when the view has rows.
                mnuSeparator.Visible = mdvPositions.Count <> 0 AndAlso optDisplayAll.Checked
                mnuPositionsCloseAllByAcct.Visible = mdvPositions.Count <> 0 AndAlso optDisplayAll.Checked

                mnuPositions.Show(tdbOpenPositions, New Point(e.X, e.Y))
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub


    Private Sub tdbOPGrouping_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOPGrouping.HeadClick

        Dim sNativeError As String = String.Empty

        Try
            ' The selection is cleared first because re-sorting moves rows, so the old selected
            ' index would point at a different position.
            moGridGrouping.SelectRow(-1)
            ' GetSort builds the new sort string from the clicked display column; SetSort then
            ' receives all display columns and that string so the header marks match the view.
            mdvGrouping.Sort = moCustomSort.GetSort(tdbOPGrouping.Splits.Item(0).DisplayColumns(e.ColIndex))
            moCustomSort.SetSort(tdbOPGrouping.Splits.Item(0).DisplayColumns, mdvGrouping.Sort)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOpenPositions_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOpenPositions.HeadClick

        Dim sNativeError As String = String.Empty

        Try
            ' Same order as for the grouping grid: clear the selection, sort the view, then update
            ' the header marks.
            moGridPositions.SelectRow(-1)
            mdvPositions.Sort = moCustomSort.GetSort(tdbOpenPositions.Splits.Item(0).DisplayColumns(e.ColIndex))
            moCustomSort.SetSort(tdbOpenPositions.Splits.Item(0).DisplayColumns, mdvPositions.Sort)
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOPGrouping_FormatText(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOPGrouping.FormatText

        Dim dEntryDate As Date
        Dim sNativeError As String = String.Empty

        Try

            ' Row indices outside the view are left with the grid's default text.
            If e.Row < 0 Or e.Row >= mdvGrouping.Count Then
                Exit Sub
            End If

            ' An entry date on or before the cutoff in the code shows as Pending; a time of
            ' exactly midnight shows the date alone, and any other value keeps the grid's default
            ' text.
            If StrComp(e.Column.DataField, "Entry Date", CompareMethod.Text) = 0 Then
                dEntryDate = mdvGrouping.Item(e.Row).Item(e.Column.DataField)
                If dEntryDate <= #1/1/1970# Then
                    e.Value = TL("Pending")
                ElseIf Hour(dEntryDate).CompareTo(0) = 0 And Minute(dEntryDate).CompareTo(0) = 0 And Second(dEntryDate).CompareTo(0) = 0 Then
                    e.Value = dEntryDate.Date
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbHPTransactions_FetchRowStyle(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FetchRowStyleEventArgs) Handles tdbOPTransactions.FetchRowStyle

        Dim sNativeError As String = String.Empty

        Try
            ' This handler runs because FetchRowStyles is True for the transactions grid only
            ' (InitializeGrids); multi-leg transactions are painted yellow.
            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then Exit Sub

            If mdvTransactions.Item(e.Row).Item("MultiLeg") Then
                e.CellStyle.BackColor = Color.Yellow
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOpenPositions_FormatText(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOpenPositions.FormatText

        Dim sColumn As String
        Dim dEntryDate As Date
        Dim nValue As Double
        Dim nSymbolType As enuSymbolType
        Dim sNativeError As String = String.Empty

        Try

            sColumn = e.Column.DataField

            If e.Row < 0 Or e.Row >= mdvPositions.Count Then
                Exit Sub
            End If

            ' Option symbols are shown through OptionContractDescriptionShort instead of the raw
            ' symbol; only the displayed text changes, so sorting and filtering still use the
            ' stored symbol.
            If StrComp(sColumn, "Symbol", CompareMethod.Text) = 0 Then

                nSymbolType = CType(mdvPositions.Item(e.Row).Item("SymbolType"), enuSymbolType)
                Dim sSymbol As String = mdvPositions.Item(e.Row).Item(sColumn)

                If nSymbolType = enuSymbolType.enuSymbolTypeOption Then
                    e.Value = OptionContractDescriptionShort(sSymbol, True, False)
                Else
                    e.Value = sSymbol
                End If

            ElseIf StrComp(sColumn, "Entry Date", CompareMethod.Text) = 0 Then
                ' Same display rule as the grouping grid: Pending at or before the cutoff, date
                ' alone at midnight.
                dEntryDate = mdvPositions.Item(e.Row).Item(sColumn)
                If dEntryDate <= #1/1/1970# Then
                    e.Value = TL("Pending")
                ElseIf Hour(dEntryDate).CompareTo(0) = 0 And Minute(dEntryDate).CompareTo(0) = 0 And Second(dEntryDate).CompareTo(0) = 0 Then
                    e.Value = dEntryDate.Date
                End If

            ElseIf StrComp(sColumn, "Last Price", CompareMethod.Text) = 0 Or StrComp(sColumn, "Entry Price", CompareMethod.Text) = 0 Then

                ' Corporate and fund prices pass the smaller increment 0.00001 to RoundPrice, and
                ' every other symbol type passes 0.0001.
                nSymbolType = CType(mdvPositions.Item(e.Row).Item("SymbolType"), enuSymbolType)
                nValue = CType(mdvPositions.Item(e.Row).Item(sColumn), Double)

                If nSymbolType = enuSymbolType.enuCorp Or nSymbolType = enuSymbolType.enuSymbolTypeFund Then
                    e.Value = COrderUtils.RoundPrice(nValue, 0.00001).ToString
                Else
                    e.Value = COrderUtils.RoundPrice(nValue, 0.0001).ToString
                End If

            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOPGrouping_FetchCellStyle(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbOPGrouping.FetchCellStyle

        Dim sColumn As String
        Dim nValue As Double
        Dim sNativeError As String = String.Empty

        Try
            ' FetchCellStyle is raised only for columns with FetchStyle set in InitializeGrids,
            ' which here is CurrentPL.
            sColumn = e.Column.DataColumn.DataField

            If e.Row < 0 Or e.Row >= mdvGrouping.Count Then
                Exit Sub
            End If

            If sColumn.CompareTo("CurrentPL") = 0 Then
                ' Rounding to two places before the sign test keeps tiny amounts black: −0.004
                ' rounds to 0 and stays black, while −0.006 rounds to −0.01 and turns red.
                nValue = System.Math.Round(CDbl(mdvGrouping.Item(e.Row).Item(sColumn)), 2)
                If nValue > 0 Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf nValue < 0 Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOpenPositions_FetchCellStyle(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbOpenPositions.FetchCellStyle

        Dim sColumn As String
        Dim nValue As Double
        Dim sNativeError As String = String.Empty

        Try
            sColumn = e.Column.DataColumn.DataField

            If e.Row < 0 Or e.Row >= mdvPositions.Count Then
                Exit Sub
            End If

            ' Same colouring rule as the grouping grid, applied to each position's CurrentPL.
            If sColumn.CompareTo("CurrentPL") = 0 Then
                nValue = System.Math.Round(CDbl(mdvPositions.Item(e.Row).Item(sColumn)), 2)
                If nValue > 0 Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf nValue < 0 Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOpenPositions_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbOpenPositions.DoubleClick

        Dim sAccountName As String
        Dim sSymbol As String
        Dim sCountry As String
        Dim sExchange As String
        Dim nSymbolType As enuSymbolType
        Dim nIndex As Integer
        Dim sNativeError As String = String.Empty

        Try
            ' Double-click asks the host to chart the selected position's symbol, after checking
            ' that the index still lies within the view.
            If tdbOpenPositions.SelectedRows.Count > 0 Then
                nIndex = tdbOpenPositions.SelectedRows(0)
                If nIndex < 0 Or nIndex >= mdvPositions.Count Then
                    Exit Sub
                End If

                'Locates which row has been selected and returns the value in the Account Name column
                sAccountName = mdvPositions.Item(nIndex)("Account Name")
                sSymbol = mdvPositions.Item(nIndex)("Symbol")
                sCountry = mdvPositions.Item(nIndex)("Country")
                sExchange = mdvPositions.Item(nIndex)("Exchange")
                nSymbolType = CType(mdvPositions.Item(nIndex)("SymbolType"), enuSymbolType)

                RaiseEvent OnChartSymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOPTransactions_FormatText(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOPTransactions.FormatText

        Dim nOrderAction As IOrder.enuOrderAction
        Dim nOrderType As IOrder.enuOrderType
        Dim dTrans As DateTime
        Dim sColumn As String
        Dim dValue As Double
        Dim nSymbolType As enuSymbolType
        Dim nCultureInfo As Globalization.CultureInfo

        Dim sNativeError As String = String.Empty

        Try

            sColumn = e.Column.DataField

            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then
                Exit Sub
            End If

            If StrComp(sColumn, "Order Action", CompareMethod.Text) = 0 Then
                ' Order action and order type are stored as Int16 codes and turned into text
                ' through COrderUtils only for display.
                nOrderAction = CType(mdvTransactions.Item(e.Row).Item(sColumn), IOrder.enuOrderAction)
                e.Value = COrderUtils.OrderActionToString(nOrderAction)
            ElseIf StrComp(sColumn, "Order Type", CompareMethod.Text) = 0 Then
                ' e.Value is reset first so that, for a multi-leg transaction, "Multi-Leg " and
                ' the order type text are joined without the grid's default text in between.
                e.Value = ""
                nOrderType = CType(mdvTransactions.Item(e.Row).Item(sColumn), IOrder.enuOrderType)
                If CBool(mdvTransactions.Item(e.Row).Item("MultiLeg")) Then
                    e.Value = "Multi-Leg "
                End If
                e.Value += COrderUtils.OrderTypeToString(nOrderType)
            ElseIf StrComp(sColumn, "Transaction Date", CompareMethod.Text) = 0 Then
                dTrans = mdvTransactions.Item(e.Row).Item(sColumn)
                ' Midnight transaction times show the date alone; other times keep the default
                ' text.
                If Hour(dTrans).CompareTo(0) = 0 And Minute(dTrans).CompareTo(0) = 0 And Second(dTrans).CompareTo(0) = 0 Then
                    e.Value = dTrans.Date
                End If
            ElseIf StrComp(sColumn, "Price", CompareMethod.Text) = 0 Then

                ' Same price rule as the positions grid: corporate and fund prices pass 0.00001,
                ' other types 0.0001.
                nSymbolType = CType(mdvTransactions.Item(e.Row).Item("SymbolType"), enuSymbolType)
                dValue = CType(mdvTransactions.Item(e.Row).Item(sColumn), Double)
                If nSymbolType = enuSymbolType.enuCorp Or nSymbolType = enuSymbolType.enuSymbolTypeFund Then
                    e.Value = COrderUtils.RoundPrice(dValue, 0.00001).ToString
                Else
                    e.Value = COrderUtils.RoundPrice(dValue, 0.0001).ToString
                End If
            ElseIf StrComp(sColumn, "Fees", CompareMethod.Text) = 0 Then
                ' Fees get the current culture's currency symbol in front and the format 0.00###,
                ' so 1.5 shows as 1.50, 1.23456 as 1.23456, and 1.234567 rounds to 1.23457. The
                ' column is only visible for a virtual broker.
                nCultureInfo = New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name)
                e.Value = String.Format("{0}{1}", nCultureInfo.NumberFormat.CurrencySymbol, Format(mdvTransactions.Item(e.Row).Item(sColumn), "0.00###"))
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOPTransactions_FetchCellStyle(ByVal sender As System.Object, ByVal e As C1.Win.C1TrueDBGrid.FetchCellStyleEventArgs) Handles tdbOPTransactions.FetchCellStyle

        Dim sColumn As String
        Dim nValue As Double
        Dim sNativeError As String = String.Empty

        Try
            sColumn = e.Column.DataColumn.DataField

            If e.Row < 0 Or e.Row >= mdvTransactions.Count Then
                Exit Sub
            End If

            ' Both sides are upper-cased, so the column name matches regardless of case; the
            ' amount is coloured by its sign without the rounding the P&L columns use.
            If sColumn.ToUpper.CompareTo("Transaction Amount".ToUpper) = 0 Then
                nValue = mdvTransactions.Item(e.Row).Item(sColumn)
                If nValue > 0 Then
                    e.CellStyle.ForeColor = Color.Green
                ElseIf nValue < 0 Then
                    e.CellStyle.ForeColor = Color.Red
                Else
                    e.CellStyle.ForeColor = Color.Black
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub tdbOPTransactions_BindingContextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tdbOPTransactions.BindingContextChanged

        Dim sNativeError As String = String.Empty

        Try
            ' Sizes the transactions grid to fit its rows: caption, plus rows times (row height +
            ' 2), plus the horizontal scroll bar, plus 8. With a caption of 20, three rows of 18
            ' and a bar of 17: 20 + 3 × 20 + 17 + 8 = 105 pixels.
            tdbOPTransactions.Height = tdbOPTransactions.CaptionHeight + tdbOPTransactions.Splits.Item(0).Rows.Count * (tdbOPTransactions.RowHeight + 2) + tdbOPTransactions.Splits.Item(0).HScrollBar.Height + 8
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub


    'Need to adjust the scroll bar after a sort because the original Scroll bar disappears
    Private Sub moPVScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moPVScrollBar.Scroll

        Dim sNativeError As String = String.Empty

        Try
            ' Only the value is stored here; AddOpenPosition, UpdateOpenPosition,
            ' RemoveOpenPosition and RemoveByAccount write it back after changing rows, and only
            ' when it lies within the bar's current Minimum to Maximum range.
            mnPVScrollValue = moPVScrollBar.Value
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub moPHScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moPHScrollBar.Scroll

        'Called when the horizontal scroll bar is clicked or used, reflects the new scroll value.

        Dim sNativeError As String = String.Empty

        Try
            mnPHScrollValue = moPHScrollBar.Value
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub moTVScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moTVScrollBar.Scroll

        Dim sNativeError As String = String.Empty

        Try
            ' Stored for AddTransactions and the remove methods, which put it back into the
            ' transactions grid's vertical bar under the same range check.
            mnTVScrollValue = moTVScrollBar.Value
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub moTHScrollBar_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles moTHScrollBar.Scroll

        'Called when the horizontal scroll bar is clicked or used, reflects the new scroll value.

        Dim sNativeError As String = String.Empty

        Try
            mnTHScrollValue = moTHScrollBar.Value
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub


#End Region

#Region "Interface"

    Friend Sub Initialize(ByVal oINI As CIni, ByVal oBroker As IBrokerClient, ByVal oTradePlanManager As ITradePlanManager, ByVal oOTUtility As IOTUtility, ByVal bVirtualBroker As Boolean)

        ' Initialize must run before any other method here, since the rest use the references,
        ' tables, views and grid wrappers set up in it.
        moTradePlanManager = oTradePlanManager
        moOTUtility = oOTUtility
        moBroker = oBroker
        mbVirtualBroker = bVirtualBroker

        ' The tables come first because the DataViews wrap them and InitializeGrids binds the
        ' grids to those views.
        InitializeDataTables()

        mdvGrouping = New DataView(mdtGrouping)
        mdvPositions = New DataView(mdtPositions)
        mdvTransactions = New DataView(mdtTransactions)

        moCustomSort = New CCustomSort
        ' Saved sorts are restored from the INI; the transactions view defaults to ascending
        ' transaction date, the other two to no sort.
        mdvGrouping.Sort = oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_GROUPINGS_SORT, "")
        mdvPositions.Sort = oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_POSITIONS_SORT, "")
        mdvTransactions.Sort = oINI.LoadData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_TRANSACTIONS_SORT, "[Transaction Date] Asc")
        ' SetSort makes each grid's header marks show the restored sort.
        moCustomSort.SetSort(tdbOPGrouping.Splits.Item(0).DisplayColumns, mdvGrouping.Sort)
        moCustomSort.SetSort(tdbOpenPositions.Splits.Item(0).DisplayColumns, mdvPositions.Sort)
        moCustomSort.SetSort(tdbOPTransactions.Splits.Item(0).DisplayColumns, mdvTransactions.Sort)

        InitializeGrids(oINI)

        cmdOpenPosition.Enabled = Not mbVirtualBroker
        cmdOpenPosition.Visible = cmdOpenPosition.Enabled
        ' At this point edit and close enable from whatever is selected;
        ' moGridPositions_SelectionChanged keeps them current afterwards.
        cmdEditPosition.Enabled = tdbOpenPositions.SelectedRows.Count <> 0 And Not mbVirtualBroker
        cmdEditPosition.Visible = Not mbVirtualBroker
        cmdClosePosition.Enabled = tdbOpenPositions.SelectedRows.Count <> 0

        ' With a virtual broker the open button is hidden, so the close button moves into its
        ' place.
        If mbVirtualBroker Then
            cmdClosePosition.Location = cmdOpenPosition.Location
        End If

        ' The scroll bars are taken by position in Controls: index 0 must be the vertical bar and
        ' index 1 the horizontal one, otherwise the CType cast throws InvalidCastException.
        moPVScrollBar = CType(tdbOpenPositions.Controls(0), VScrollBar)
        moPHScrollBar = CType(tdbOpenPositions.Controls(1), HScrollBar)
        moTVScrollBar = CType(tdbOPTransactions.Controls(0), VScrollBar)
        moTHScrollBar = CType(tdbOPTransactions.Controls(1), HScrollBar)

        ' SetGrouping runs last, once the grids, views and wrappers exist, and puts the display
        ' into the mode of the checked option button.
        SetGrouping()

    End Sub

    Private Sub InitializeDataTables()

        'Groupings table
        mdtGrouping = New DataTable(GROUPINGS_TABLE)
        mdtGrouping.Columns.Add("Account Name", System.Type.GetType("System.String"))
        mdtGrouping.Columns.Add(GROUPINGS_TABLE, System.Type.GetType("System.String"))
        mdtGrouping.Columns.Add("Entry Date", System.Type.GetType("System.DateTime"))
        mdtGrouping.Columns.Add("Num Longs", System.Type.GetType("System.Int16"))
        mdtGrouping.Columns.Add("Num Shorts", System.Type.GetType("System.Int16"))
        mdtGrouping.Columns.Add("Shares Long", System.Type.GetType("System.Int32"))
        mdtGrouping.Columns.Add("Shares Short", System.Type.GetType("System.Int32"))
        mdtGrouping.Columns.Add("Value Longs", System.Type.GetType("System.Double"))
        mdtGrouping.Columns.Add("Value Shorts", System.Type.GetType("System.Double"))
        mdtGrouping.Columns.Add("CurrentPL", System.Type.GetType("System.Double"))
        mdtGrouping.Columns.Add("UnderlierSymbol", System.Type.GetType("System.String"))
        mdtGrouping.Columns.Add("UnderlierCountry", System.Type.GetType("System.String"))
        mdtGrouping.Columns.Add("UnderlierExchange", System.Type.GetType("System.String"))
        mdtGrouping.Columns.Add("UnderlierSymbolType", System.Type.GetType("System.Int16"))

        'Set the key field
        Dim keyColumns() As DataColumn = New DataColumn(1) {}
        ' The grouping table is keyed by account plus group name, so each group appears once per
        ' account.
        keyColumns(0) = mdtGrouping.Columns("Account Name")
        keyColumns(1) = mdtGrouping.Columns(GROUPINGS_TABLE)
        mdtGrouping.PrimaryKey = keyColumns

        'Positions table
        mdtPositions = New DataTable(POSITIONS_TABLE)
        mdtPositions.Columns.Add("Account Name", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Symbol", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Country", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Exchange", System.Type.GetType("System.String"))
        ' SymbolType columns hold the enum's numeric value as Int16.
        mdtPositions.Columns.Add("SymbolType", System.Type.GetType("System.Int16"))
        mdtPositions.Columns.Add("Entry Date", System.Type.GetType("System.DateTime"))
        mdtPositions.Columns.Add("Entry Price", System.Type.GetType("System.Double"))
        mdtPositions.Columns.Add("Quantity", System.Type.GetType("System.Single"))
        mdtPositions.Columns.Add("Last Price", System.Type.GetType("System.Double"))
        mdtPositions.Columns.Add("CurrentPL", System.Type.GetType("System.Double"))
        mdtPositions.Columns.Add("ManagerID", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Memo", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("IsOption", System.Type.GetType("System.Boolean"))
        mdtPositions.Columns.Add("IsBasket", System.Type.GetType("System.Boolean"))
        mdtPositions.Columns.Add("IsThrottle", System.Type.GetType("System.Boolean"))
        mdtPositions.Columns.Add("UnderlierSymbol", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("UnderlierCountry", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("UnderlierExchange", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("UnderlierSymbolType", System.Type.GetType("System.Int16"))
        mdtPositions.Columns.Add("Basket", System.Type.GetType("System.String"))
        mdtPositions.Columns.Add("Throttle", System.Type.GetType("System.String"))

        'Set the key field
        Dim Keys1Columns() As DataColumn = New DataColumn(4) {}
        ' Positions are keyed by account, symbol, country, exchange and symbol type, so adding a
        ' row with an existing combination throws ConstraintException; that is why AddOpenPosition
        ' removes the position before adding it.
        Keys1Columns(0) = mdtPositions.Columns("Account Name")
        Keys1Columns(1) = mdtPositions.Columns("Symbol")
        Keys1Columns(2) = mdtPositions.Columns("Country")
        Keys1Columns(3) = mdtPositions.Columns("Exchange")
        Keys1Columns(4) = mdtPositions.Columns("SymbolType")
        mdtPositions.PrimaryKey = Keys1Columns

        'Transactions table
        mdtTransactions = New DataTable(TRANSACTIONS_TABLE)
        ' Transactions have no key; their rows carry the position's five key columns so filters
        ' can find them, and AddTransactions deletes a position's old rows before adding its
        ' current ones.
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
        mdtTransactions.Columns.Add("MultiLeg", System.Type.GetType("System.Boolean"))

    End Sub

    Private Sub InitializeGrids(ByVal oINI As CIni)

        ' Width lists passed with the INI to CGrid.LoadGrid, one list per grid.
        Dim nGroupingColWidths() As Integer = {100, 200, 60, 60, 60, 60, 60, 60, 60, 60}
        Dim nPositionColWidths() As Integer = {130, 130, 100, 130, 100, 100, 100, 100, 100}
        Dim nTransactionsColWidths() As Integer = {120, 80, 100, 50, 60, 70, 70, 90, 0}

        CGrid.InitGrid(tdbOPGrouping)
        CGrid.InitGrid(tdbOpenPositions)
        CGrid.InitGrid(tdbOPTransactions)

        CGrid.LoadGrid(oINI, tdbOPGrouping, nGroupingColWidths)
        CGrid.LoadGrid(oINI, tdbOpenPositions, nPositionColWidths)
        CGrid.LoadGrid(oINI, tdbOPTransactions, nTransactionsColWidths)

        ' Each grid gets a CGrid wrapper; the wrappers raise the SelectionChanged events handled
        ' above.
        moGridGrouping = New CGrid(tdbOPGrouping, CGrid.enuMultiSelect.enuMultiSelectNone, True)
        moGridPositions = New CGrid(tdbOpenPositions, CGrid.enuMultiSelect.enuMultiSelectNone, True)
        moGridTransactions = New CGrid(tdbOPTransactions, CGrid.enuMultiSelect.enuMultiSelectNone, True)
        moGridGrouping.PageOneRow = True
        moGridPositions.PageOneRow = True
        moGridTransactions.PageOneRow = True

        tdbOPGrouping.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbOpenPositions.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbOPTransactions.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee

        tdbOPGrouping.AllowColSelect = False
        tdbOpenPositions.AllowColSelect = False
        tdbOPTransactions.AllowColSelect = False

        ' Account Name is hidden because the views already filter to a single account.
        tdbOPGrouping.Splits(0).DisplayColumns("Account Name").Visible = False
        tdbOpenPositions.Splits(0).DisplayColumns("Account Name").Visible = False

        ' Memo is shown only for a real broker, while Fees is shown only for a virtual one.
        tdbOpenPositions.Splits(0).DisplayColumns("Memo").Visible = Not mbVirtualBroker
        tdbOPTransactions.Splits(0).DisplayColumns("Fees").Visible = mbVirtualBroker
        tdbOPTransactions.Splits(0).DisplayColumns("MultiLeg").Visible = False

        ' The Grouping and Symbol columns are kept at least 72 wide, even when a saved layout is
        ' narrower.
        If tdbOPGrouping.Splits(0).DisplayColumns(GROUPINGS_TABLE).Width < 72 Then
            tdbOPGrouping.Splits(0).DisplayColumns(GROUPINGS_TABLE).Width = 72
        End If
        If tdbOpenPositions.Splits(0).DisplayColumns("Symbol").Width < 72 Then
            tdbOpenPositions.Splits(0).DisplayColumns("Symbol").Width = 72
        End If

        ' Setting NumberFormat to "FormatText Event" makes the grid raise FormatText for that
        ' column, which the FormatText handlers above rely on; the Currency columns are formatted
        ' by the grid itself.
        tdbOPGrouping.Splits(0).DisplayColumns("Entry Date").DataColumn.NumberFormat = "FormatText Event"
        tdbOPGrouping.Splits(0).DisplayColumns("CurrentPL").DataColumn.NumberFormat = "Currency"
        tdbOPGrouping.Splits(0).DisplayColumns("Value Longs").DataColumn.NumberFormat = "Currency"
        tdbOPGrouping.Splits(0).DisplayColumns("Value Shorts").DataColumn.NumberFormat = "Currency"


        tdbOpenPositions.Splits(0).DisplayColumns("Symbol").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenPositions.Splits(0).DisplayColumns("Entry Date").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenPositions.Splits(0).DisplayColumns("Entry Price").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenPositions.Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "FormatText Event"
        tdbOpenPositions.Splits(0).DisplayColumns("CurrentPL").DataColumn.NumberFormat = "Currency"

        tdbOPTransactions.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
        tdbOPTransactions.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"
        tdbOPTransactions.Splits(0).DisplayColumns("Price").DataColumn.NumberFormat = "FormatText Event"
        tdbOPTransactions.Splits(0).DisplayColumns("Commission").DataColumn.NumberFormat = "Currency"
        tdbOPTransactions.Splits(0).DisplayColumns("Fees").DataColumn.NumberFormat = "FormatText Event"
        tdbOPTransactions.Splits(0).DisplayColumns("Transaction Amount").DataColumn.NumberFormat = "Currency"

        ' FetchStyle limits FetchCellStyle to the P&L and transaction amount columns.
        tdbOPGrouping.Splits(0).DisplayColumns("CurrentPL").FetchStyle = True
        tdbOpenPositions.Splits(0).DisplayColumns("CurrentPL").FetchStyle = True
        tdbOPTransactions.Splits(0).DisplayColumns("Transaction Amount").FetchStyle = True

        ' Only the transactions grid raises FetchRowStyle, for the multi-leg colouring.
        tdbOPGrouping.FetchRowStyles = False
        tdbOpenPositions.FetchRowStyles = False
        tdbOPTransactions.FetchRowStyles = True

        ' Binding comes last with holdFields True so the column layout set above is kept; the
        ' ChildGrid links make positions the child of grouping and transactions the child of
        ' positions, and SetGrouping later unlinks or relinks the first pair.
        tdbOPGrouping.SetDataBinding(mdvGrouping, "", True)
        tdbOPGrouping.ChildGrid = tdbOpenPositions
        tdbOpenPositions.SetDataBinding(mdvPositions, "", True)
        tdbOpenPositions.ChildGrid = tdbOPTransactions
        tdbOPTransactions.SetDataBinding(mdvTransactions, "", True)

    End Sub

    Private Sub SetGrouping()

        ' Open child grids are collapsed first, so no detail grid keeps showing rows from the old
        ' mode.
        If Not tdbOPGrouping.ChildGrid Is Nothing AndAlso tdbOPGrouping.ChildGrid.Visible Then
            tdbOPGrouping.CollapseChild()
        End If

        If Not tdbOpenPositions.ChildGrid Is Nothing AndAlso tdbOpenPositions.ChildGrid.Visible Then
            tdbOpenPositions.CollapseChild()
        End If

        If optDisplayAll.Checked Then
            ' In Display All mode the grouping grid is taken out of the chain and hidden, and the
            ' positions grid moves up under the filter frame. With the close button's Left at 500,
            ' the grid starts at x = 5 and is 490 wide, leaving 5 pixels on each side; its height
            ' runs to 5 pixels above the control's bottom.
            tdbOPGrouping.ChildGrid = Nothing
            tdbOPGrouping.Visible = False
            tdbOpenPositions.Visible = True
            tdbOpenPositions.Location = New Point(5, fraFilter.Bottom + 5)
            tdbOpenPositions.Size = New Size(cmdClosePosition.Left - 10, Me.Height - tdbOpenPositions.Top - 5)
            ' The Nothing check guards calls made before Initialize has created the view.
            If Not mdvPositions Is Nothing Then
                mdvPositions.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"
            End If
        Else
            ' The grouping context menu shows only the close commands that belong to the current
            ' mode.
            mnuCloseOptionTrade.Visible = optDisplayOptions.Checked
            mnuCloseAllOptionTrades.Visible = optDisplayOptions.Checked
            mnuCloseBasket.Visible = optDisplayBasket.Checked
            mnuCloseAllBaskets.Visible = optDisplayBasket.Checked
            mnuGroupingSeparator.Visible = (optDisplayOptions.Checked OrElse optDisplayBasket.Checked OrElse optDisplayThrottle.Checked)
            mnuCloseThrottleTrade.Visible = optDisplayThrottle.Checked
            mnuCloseAllThrottleTrades.Visible = optDisplayThrottle.Checked

            ' Relinking makes a grouping selection drive the positions grid again; UpdateGrouping
            ' then rebuilds the groups for the new mode.
            tdbOPGrouping.ChildGrid = tdbOpenPositions
            tdbOPGrouping.Visible = True
            tdbOPGrouping.Location = New Point(5, fraFilter.Bottom + 5)
            tdbOPGrouping.Size = New Size(cmdClosePosition.Left - 10, Me.Height - tdbOPGrouping.Top - 5)
            UpdateGrouping()
        End If

        If Not moGridPositions Is Nothing Then
            ' The positions selection is cleared because the set of rows on show has changed.
            moGridPositions.ClearRowSelections()
            moGridPositions.UpdateRowSelections(True) 'Update the selected rows
        End If

    End Sub

    Friend Sub Terminate(ByVal oINI As CIni)

        ' Layouts and sorts are saved under the same keys Initialize reads. After the tables,
        ' views and sorter are disposed and their references dropped, no other method of this
        ' control should be called, as each relies on those objects.
        CGrid.SaveGrid(oINI, tdbOPGrouping)
        CGrid.SaveGrid(oINI, tdbOpenPositions)
        CGrid.SaveGrid(oINI, tdbOPTransactions)

        oINI.SaveData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_GROUPINGS_SORT, mdvGrouping.Sort)
        oINI.SaveData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_POSITIONS_SORT, mdvPositions.Sort)
        oINI.SaveData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_TRANSACTIONS_SORT, mdvTransactions.Sort)

        mdtGrouping.Dispose()
        mdvGrouping.Dispose()
        mdtPositions.Dispose()
        mdvPositions.Dispose()
        mdtTransactions.Dispose()
        mdvTransactions.Dispose()

        moCustomSort.Dispose()
        mdtGrouping = Nothing
        mdvGrouping = Nothing
        mdtPositions = Nothing
        mdvPositions = Nothing
        mdtTransactions = Nothing
        mdvTransactions = Nothing
        moCustomSort = Nothing
        moGridGrouping = Nothing
        moGridPositions = Nothing
        moGridTransactions = Nothing
        moTradePlanManager = Nothing
        moOTUtility = Nothing

    End Sub

    Friend Sub AddOpenPositions(ByVal colOpenPositions As IPositionCollection)

        Dim oRow As DataRow
        Dim oTransRow As DataRow

        For Each oManager As IPositionManager In colOpenPositions.Positions
            For Each oPosition As IPosition In oManager.Positions

                ' Positions with nothing left to close are skipped.
                If oPosition.CloseableQuantity = 0 Then
                    Continue For
                End If

                oRow = mdtPositions.NewRow
                oRow("Account Name") = oPosition.AccountName
                oRow("Symbol") = oPosition.Symbol
                oRow("Country") = oPosition.Country
                oRow("Exchange") = oPosition.Exchange
                oRow("SymbolType") = oPosition.SymbolType
                oRow("Entry Date") = oPosition.EntryDate
                ' The entry price shown is the average computed by CTradeStats, and Quantity is
                ' the aggregate quantity.
                oRow("Entry Price") = CTradeStats.AvgEntryPrice(oPosition)
                oRow("Quantity") = oPosition.AggregateQuantity
                oRow("Last Price") = oPosition.LastPrice
                oRow("CurrentPL") = oPosition.CurrentPL
                oRow("ManagerID") = oPosition.ManagerID
                oRow("Memo") = oPosition.Memo
                ' IsOption only counts rows already in the table, so in this loop its result
                ' depends on which positions were added earlier.
                oRow("IsOption") = IsOptionPosition(oPosition)
                ' The three flags decide which grouping mode includes the row (UpdateGrouping),
                ' while Basket and Throttle hold the group names used as grouping keys.
                oRow("IsBasket") = moTradePlanManager.IsBasketTrade(moBroker.Broker, oPosition)
                oRow("IsThrottle") = moTradePlanManager.IsThrottleTrade(moBroker.Broker, oPosition)
                oRow("UnderlierSymbol") = oPosition.UnderlyerSymbol
                oRow("UnderlierCountry") = oPosition.UnderlyerCountry
                oRow("UnderlierExchange") = oPosition.UnderlyerExchange
                oRow("UnderlierSymbolType") = oPosition.UnderlyerSymbolType
                oRow("Basket") = GetBasketID(oPosition)
                oRow("Throttle") = GetThrottleID(oPosition)
                ' This bulk add removes nothing first, so a position already in the table has the
                ' same key and Rows.Add throws ConstraintException.
                mdtPositions.Rows.Add(oRow)

                ' Each transaction becomes its own row carrying the position's key columns, which
                ' is how the transactions filter finds it.
                For Each oTran As IPosition.TypePositionTransaction In oPosition.Transactions
                    oTransRow = mdtTransactions.NewRow
                    oTransRow("Account Name") = oPosition.AccountName
                    oTransRow("Symbol") = oPosition.Symbol
                    oTransRow("Country") = oPosition.Country
                    oTransRow("Exchange") = oPosition.Exchange
                    oTransRow("SymbolType") = oPosition.SymbolType
                    oTransRow("Entry Date") = oPosition.EntryDate
                    oTransRow("Exit Date") = oPosition.ExitDate
                    oTransRow("Transaction Date") = oTran.dTransDate
                    oTransRow("Order Action") = oTran.nOrderAction
                    oTransRow("Order Type") = oTran.nOrderType
                    oTransRow("Quantity") = oTran.fQuantity
                    oTransRow("Price") = oTran.dPrice
                    oTransRow("Commission") = oTran.dCommission
                    oTransRow("Fees") = oTran.dFees
                    oTransRow("Transaction Amount") = oTran.dAmount
                    oTransRow("MultiLeg") = oTran.bMultiLeg
                    mdtTransactions.Rows.Add(oTransRow)
                Next

            Next
        Next

        ' Groups are rebuilt once, after all rows are in, and their totals recomputed.
        UpdateGrouping()
        UpdateGroupedFields()

    End Sub

    Friend Sub AddOpenPosition(ByVal oPosition As IPosition)

        Dim oRow As DataRow
        Dim bVisible As Boolean

        'Remove the position from the list first
        RemoveOpenPosition(oPosition)

        ' The row is built after the removal, so IsOptionPosition below does not count this
        ' position's own old row.
        oRow = mdtPositions.NewRow
        oRow("Account Name") = oPosition.AccountName
        oRow("Symbol") = oPosition.Symbol
        oRow("Country") = oPosition.Country
        oRow("Exchange") = oPosition.Exchange
        oRow("SymbolType") = oPosition.SymbolType
        oRow("Entry Date") = oPosition.EntryDate
        oRow("Entry Price") = CTradeStats.AvgEntryPrice(oPosition)
        oRow("Quantity") = oPosition.AggregateQuantity
        oRow("Last Price") = oPosition.LastPrice
        oRow("CurrentPL") = oPosition.CurrentPL
        oRow("ManagerID") = oPosition.ManagerID
        oRow("Memo") = oPosition.Memo
        oRow("IsOption") = IsOptionPosition(oPosition)
        oRow("IsBasket") = moTradePlanManager.IsBasketTrade(moBroker.Broker, oPosition)
        oRow("IsThrottle") = moTradePlanManager.IsThrottleTrade(moBroker.Broker, oPosition)
        oRow("UnderlierSymbol") = oPosition.UnderlyerSymbol
        oRow("UnderlierCountry") = oPosition.UnderlyerCountry
        oRow("UnderlierExchange") = oPosition.UnderlyerExchange
        oRow("UnderlierSymbolType") = oPosition.UnderlyerSymbolType
        oRow("Basket") = GetBasketID(oPosition)
        oRow("Throttle") = GetThrottleID(oPosition)

        ' bVisible records whether the transactions child was open; the Finally block reopens it
        ' and restores the saved vertical scroll value even if Rows.Add throws, then resumes
        ' layout.
        Me.tdbOpenPositions.SuspendLayout()
        Try
            bVisible = tdbOpenPositions.ChildGrid.Visible
            mdtPositions.Rows.Add(oRow)
        Finally
            If (mnPVScrollValue >= moPVScrollBar.Minimum AndAlso mnPVScrollValue <= moPVScrollBar.Maximum) Then moPVScrollBar.Value = mnPVScrollValue
            If bVisible Then tdbOpenPositions.ExpandChild()
            Me.tdbOpenPositions.ResumeLayout()
        End Try

        ' Transactions are replaced with the position's current list, then groups are rebuilt
        ' because the new row may start or join one.
        AddTransactions(oPosition)
        UpdateGrouping()
        UpdateGroupedFields()

    End Sub

    ''' <summary>
    ''' Only a position already in the table is updated; an unknown one is ignored. The entry,
    ''' price, quantity, P&amp;L and memo fields change, and the basket and throttle the position is
    ''' in now (a basket trades a symbol held before it, Close Basket leaves that part). Grouping
    ''' totals are recounted; the grouping rows are rebuilt when a basket or throttle changed.
    ''' </summary>
    Friend Sub UpdateOpenPosition(ByVal oPosition As IPosition)

        Dim bVisible As Boolean
        Dim bRegroup As Boolean

        ' The five key columns match at most one row, since they form the table's primary key; an
        ' unknown position leaves Count at 0 and nothing changes.
        Dim oView As New DataView(mdtPositions)
        With oView
            .RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' AND [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' AND [Country] = '" & SQLFixup(oPosition.Country) & "' AND [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' AND [SymbolType] = '" & CInt(oPosition.SymbolType) & "'"
        End With
        If oView.Count > 0 Then
            Me.tdbOpenPositions.SuspendLayout()
            Try
                bVisible = tdbOpenPositions.ChildGrid.Visible
                oView.Item(0)("Entry Date") = oPosition.EntryDate
                oView.Item(0)("Entry Price") = CTradeStats.AvgEntryPrice(oPosition)
                oView.Item(0)("Quantity") = oPosition.AggregateQuantity
                oView.Item(0)("Last Price") = oPosition.LastPrice
                oView.Item(0)("CurrentPL") = oPosition.CurrentPL
                oView.Item(0)("Memo") = oPosition.Memo
                ' bRegroup is computed before Basket and Throttle are overwritten, comparing
                ' stored and current IDs with Equals; a stored B1 against a current B2 gives True.
                bRegroup = Not Equals(oView.Item(0)("Basket"), GetBasketID(oPosition)) OrElse Not Equals(oView.Item(0)("Throttle"), GetThrottleID(oPosition))
                oView.Item(0)("IsBasket") = moTradePlanManager.IsBasketTrade(moBroker.Broker, oPosition)
                oView.Item(0)("IsThrottle") = moTradePlanManager.IsThrottleTrade(moBroker.Broker, oPosition)
                oView.Item(0)("Basket") = GetBasketID(oPosition)
                oView.Item(0)("Throttle") = GetThrottleID(oPosition)
            Finally
                If (mnPVScrollValue >= moPVScrollBar.Minimum AndAlso mnPVScrollValue <= moPVScrollBar.Maximum) Then moPVScrollBar.Value = mnPVScrollValue
                If bVisible Then tdbOpenPositions.ExpandChild()
                Me.tdbOpenPositions.ResumeLayout()
            End Try
            AddTransactions(oPosition)
            ' A changed basket or throttle rebuilds the grouping rows along with their totals;
            ' otherwise only the totals are recomputed.
            If bRegroup Then UpdateGrouping() Else UpdateGroupedFields()
        End If

    End Sub

    Friend Sub RemoveOpenPosition(ByVal oPosition As IPosition)

        Dim oViewPositions As New DataView(mdtPositions)
        Dim oViewTransactions As New DataView(mdtTransactions)

        With oViewPositions
            .RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' AND [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' AND [Country] = '" & SQLFixup(oPosition.Country) & "' AND [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' AND [SymbolType] = " & CInt(oPosition.SymbolType)
        End With

        ' Transactions carry the same key columns, so the positions filter serves for them too.
        oViewTransactions.RowFilter = oViewPositions.RowFilter

        ' If the open transactions detail shows exactly this position, meaning its filter string
        ' equals this one ignoring case, it is collapsed before its rows disappear.
        If tdbOpenPositions.ChildGrid.Visible = True Then
            If StrComp(mdvTransactions.RowFilter, oViewTransactions.RowFilter, CompareMethod.Text) = 0 Then
                tdbOpenPositions.CollapseChild()
            End If
        End If

        If oViewPositions.Count > 0 Then
            Me.tdbOpenPositions.SuspendLayout()
            Try
                ' Each Delete drops the row out of the filtered view, so index 0 names the next
                ' match until Count reaches 0.
                While oViewPositions.Count > 0
                    oViewPositions.Delete(0)
                End While
            Finally
                If (mnPVScrollValue >= moPVScrollBar.Minimum AndAlso mnPVScrollValue <= moPVScrollBar.Maximum) Then moPVScrollBar.Value = mnPVScrollValue
                Me.tdbOpenPositions.ResumeLayout()
            End Try
        End If

        If oViewTransactions.Count > 0 Then
            Me.tdbOPTransactions.SuspendLayout()
            Try
                While oViewTransactions.Count > 0
                    oViewTransactions.Delete(0)
                End While
            Finally
                ' The transactions grid gets its saved vertical scroll value back, under the same
                ' range check.
                If (mnTVScrollValue >= moTVScrollBar.Minimum AndAlso mnTVScrollValue <= moTVScrollBar.Maximum) Then moTVScrollBar.Value = mnTVScrollValue
                Me.tdbOPTransactions.ResumeLayout()
            End Try
        End If

        ' Groups are rebuilt so that a group left without positions disappears.
        UpdateGrouping()

    End Sub

    Friend Sub RemoveByAccount(ByVal sAccountName As String)

        Dim oViewPositions As New DataView(mdtPositions)
        Dim oViewTransactions As New DataView(mdtTransactions)

        ' Every position and transaction of the account is removed, whatever its symbol.
        oViewPositions.RowFilter = "[Account Name] = '" & SQLFixup(sAccountName) & "'"
        oViewTransactions.RowFilter = oViewPositions.RowFilter

        If tdbOpenPositions.ChildGrid.Visible = True Then
            ' InStr is used because a selected position's transactions filter starts with the
            ' account clause: "[Account Name] = 'X'" is found inside "[Account Name] = 'X' AND
            ' [Symbol] = ...", so the detail collapses when it shows any position of this account.
            If InStr(mdvTransactions.RowFilter, oViewPositions.RowFilter, CompareMethod.Text) > 0 Then
                tdbOpenPositions.CollapseChild()
            End If
        End If

        If oViewPositions.Count > 0 Then
            Me.tdbOpenPositions.SuspendLayout()
            Try
                While oViewPositions.Count > 0
                    oViewPositions.Delete(0)
                End While
            Finally
                If (mnPVScrollValue >= moPVScrollBar.Minimum AndAlso mnPVScrollValue <= moPVScrollBar.Maximum) Then moPVScrollBar.Value = mnPVScrollValue
                Me.tdbOpenPositions.ResumeLayout()
            End Try
        End If

        If oViewTransactions.Count > 0 Then
            Me.tdbOPTransactions.SuspendLayout()
            Try
                While oViewTransactions.Count > 0
                    oViewTransactions.Delete(0)
                End While
            Finally
                If (mnTVScrollValue >= moTVScrollBar.Minimum AndAlso mnTVScrollValue <= moTVScrollBar.Maximum) Then moTVScrollBar.Value = mnTVScrollValue
                Me.tdbOPTransactions.ResumeLayout()
            End Try
        End If

    End Sub

    Private Sub AddTransactions(ByVal oPosition As IPosition)

        Dim oView As New DataView(mdtTransactions)
        Dim oRow As DataRow

        With oView
            ' All transaction rows for the position are deleted first, so its current list
            ' replaces them; with NumTransactions at 0 the position is left with none.
            .RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' AND [Symbol] = '" & SQLFixup(oPosition.Symbol) & "' AND [Country] = '" & SQLFixup(oPosition.Country) & "' AND [Exchange] = '" & SQLFixup(oPosition.Exchange) & "' AND [SymbolType] = '" & CInt(oPosition.SymbolType) & "'"
        End With

        If oView.Count > 0 Then
            Me.tdbOPTransactions.SuspendLayout()
            Try
                While oView.Count > 0
                    oView.Delete(0)
                End While
            Finally
                If (mnTVScrollValue >= moTVScrollBar.Minimum AndAlso mnTVScrollValue <= moTVScrollBar.Maximum) Then moTVScrollBar.Value = mnTVScrollValue
                Me.tdbOPTransactions.ResumeLayout()
            End Try
        End If

        If oPosition.NumTransactions > 0 Then
            Me.tdbOPTransactions.SuspendLayout()
            Try
                ' New rows copy the position's key columns and dates, plus each transaction's own
                ' fields.
                For Each oTran As IPosition.TypePositionTransaction In oPosition.Transactions
                    oRow = mdtTransactions.NewRow
                    oRow("Account Name") = oPosition.AccountName
                    oRow("Symbol") = oPosition.Symbol
                    oRow("Country") = oPosition.Country
                    oRow("Exchange") = oPosition.Exchange
                    oRow("SymbolType") = oPosition.SymbolType
                    oRow("Entry Date") = oPosition.EntryDate
                    oRow("Exit Date") = oPosition.ExitDate
                    oRow("Transaction Date") = oTran.dTransDate
                    oRow("Order Action") = oTran.nOrderAction
                    oRow("Order Type") = oTran.nOrderType
                    oRow("Quantity") = oTran.fQuantity
                    oRow("Price") = oTran.dPrice
                    oRow("Commission") = oTran.dCommission
                    oRow("Fees") = oTran.dFees
                    oRow("Transaction Amount") = oTran.dAmount
                    oRow("MultiLeg") = oTran.bMultiLeg
                    mdtTransactions.Rows.Add(oRow)
                Next
            Finally
                If (mnTVScrollValue >= moTVScrollBar.Minimum AndAlso mnTVScrollValue <= moTVScrollBar.Maximum) Then moTVScrollBar.Value = mnTVScrollValue
                Me.tdbOPTransactions.ResumeLayout()
            End Try
        End If

    End Sub

    Private Sub AddGrouping(ByVal oPosition As IPosition)

        ' The group name comes from GetGroup for the current mode, and the underlier fields from
        ' the position.
        AddGrouping(oPosition.AccountName, GetGroup(oPosition), oPosition.UnderlyerSymbol, oPosition.UnderlyerCountry, oPosition.UnderlyerExchange, oPosition.UnderlyerSymbolType)

    End Sub

    Private Sub AddGrouping(ByVal sAccountName As String, ByVal sGrouping As String, ByVal sUnderlierSymbol As String, ByVal sUnderlierCountry As String, ByVal sUnderlierExchange As String, ByVal sUnderlierSymbolType As enuSymbolType)

        'Add record to grouping table if needed
        Dim oView As New DataView(mdtGrouping)
        ' An empty group name adds no row, so Display All mode, where the group name is empty,
        ' never creates groups.
        If sGrouping.Length = 0 Then
            Exit Sub
        End If

        With oView
            .RowFilter = "[Account Name] = '" & SQLFixup(sAccountName) & "' AND [Grouping] = '" & SQLFixup(sGrouping) & "'"
        End With
        ' An existing group is left as it is, so the first position seen fixes the row's underlier
        ' fields.
        If oView.Count = 0 Then
            Dim nRow As DataRow
            nRow = mdtGrouping.NewRow
            nRow("Account Name") = sAccountName
            nRow(GROUPINGS_TABLE) = sGrouping
            ' The totals start at zero; UpdateGroupedFields fills them in.
            nRow("Entry Date") = Now
            nRow("Num Longs") = 0
            nRow("Num Shorts") = 0
            nRow("Shares Long") = 0
            nRow("Shares Short") = 0
            nRow("Value Longs") = 0
            nRow("Value Shorts") = 0
            nRow("CurrentPL") = 0
            nRow("UnderlierSymbol") = sUnderlierSymbol
            nRow("UnderlierCountry") = sUnderlierCountry
            nRow("UnderlierExchange") = sUnderlierExchange
            nRow("UnderlierSymbolType") = sUnderlierSymbolType
            mdtGrouping.Rows.Add(nRow)
        End If

    End Sub

    Private Sub UpdateGrouping()

        Dim bIsGroupType As Boolean
        Dim sGroupField As String

        Me.tdbOPGrouping.SuspendLayout()
        Try
            'First remove all records from the grouping table adding back as needed
            While mdtGrouping.Rows.Count > 0
                mdtGrouping.Rows.Remove(mdtGrouping.Rows.Item(0))
            End While
            sGroupField = GetGroupField()
            ' An early Exit Sub inside the Try still runs the Finally block, so layout is always
            ' resumed.
            If sGroupField.Length = 0 Then Exit Sub

            ' All accounts' rows are scanned; the grouping view's account filter hides groups of
            ' other accounts.
            For nRowNum As Integer = 0 To mdtPositions.Rows.Count - 1
                'Only add the groups based on what the user has irequested
                Select Case True
                    ' Select Case True takes the first checked option; its flag column decides
                    ' which positions form groups.
                    Case optDisplayOptions.Checked
                        bIsGroupType = CBool(mdtPositions.Rows(nRowNum)("IsOption"))
                    Case optDisplayBasket.Checked
                        bIsGroupType = CBool(mdtPositions.Rows(nRowNum)("IsBasket"))
                    Case optDisplayThrottle.Checked
                        bIsGroupType = CBool(mdtPositions.Rows(nRowNum)("IsThrottle"))
                    Case Else
                        bIsGroupType = False
                End Select
                If bIsGroupType Then
                    ' The group name is the row's value in the mode's column, for example
                    ' UnderlierSymbol in options mode.
                    AddGrouping(mdtPositions.Rows(nRowNum)("Account Name"), mdtPositions.Rows(nRowNum)(sGroupField), mdtPositions.Rows(nRowNum)("UnderlierSymbol"), mdtPositions.Rows(nRowNum)("UnderlierCountry"), mdtPositions.Rows(nRowNum)("UnderlierExchange"), CType(mdtPositions.Rows(nRowNum)("UnderlierSymbolType"), enuSymbolType))
                End If
            Next
            UpdateGroupedFields()
        Finally
            Me.tdbOPGrouping.ResumeLayout()
        End Try

    End Sub

    Private Sub UpdateGroupedFields()

        Dim vTemp As DateTime
        Dim sGroupField As String
        Dim sValue As String

        Dim oView As New DataView(mdtGrouping)
        Try
            ' Each grouping row is reset first; Entry Date is set to Now so the minimum found
            ' below can only move earlier.
            For nRowNum As Integer = 0 To oView.Count - 1
                oView.Item(nRowNum)("Entry Date") = Now
                oView.Item(nRowNum)("CurrentPL") = 0
                oView.Item(nRowNum)("Num Longs") = 0
                oView.Item(nRowNum)("Shares Long") = 0
                oView.Item(nRowNum)("Value Longs") = 0
                oView.Item(nRowNum)("Num Shorts") = 0
                oView.Item(nRowNum)("Shares Short") = 0
                oView.Item(nRowNum)("Value Shorts") = 0
            Next

            'Only add the groups based on what the user has irequested
            sGroupField = GetGroupField()
            If sGroupField.Length = 0 Then Exit Sub

            ' Every position whose account and group-column value match a grouping row is added
            ' in, whether or not its flag column is set.
            For nRowNum As Integer = 0 To mdtPositions.Rows.Count - 1
                sValue = mdtPositions.Rows.Item(nRowNum).Item(sGroupField)
                oView.RowFilter = "[Account Name] = '" & SQLFixup(mdtPositions.Rows.Item(nRowNum)("Account Name")) & "' AND [Grouping] = '" & SQLFixup(sValue) & "'"
                If oView.Count > 0 Then
                    oView.Item(0)("CurrentPL") = CDbl(oView.Item(0)("CurrentPL")) + CDbl(mdtPositions.Rows.Item(nRowNum)("CurrentPL"))
                    ' Quantity is converted with CLng, so a Single such as 0.4 rounds to 0 and
                    ' counts as neither long nor short. Example: quantities 100 at last price 10
                    ' and −50 at 20 give Num Longs 1, Shares Long 100, Value Longs 1000, Num
                    ' Shorts 1, Shares Short 50, Value Shorts 1000, and CurrentPL the sum of both
                    ' rows.
                    If CLng(mdtPositions.Rows.Item(nRowNum)("Quantity")) > 0 Then
                        oView.Item(0)("Num Longs") = CDbl(oView.Item(0)("Num Longs")) + 1
                        oView.Item(0)("Shares Long") = CDbl(oView.Item(0)("Shares Long")) + CLng(mdtPositions.Rows.Item(nRowNum)("Quantity"))
                        oView.Item(0)("Value Longs") = CDbl(oView.Item(0)("Value Longs")) + CSng(mdtPositions.Rows.Item(nRowNum)("Last Price")) * CLng(mdtPositions.Rows.Item(nRowNum)("Quantity"))
                    ElseIf CLng(mdtPositions.Rows.Item(nRowNum)("Quantity")) < 0 Then
                        oView.Item(0)("Num Shorts") = CDbl(oView.Item(0)("Num Shorts")) + 1
                        oView.Item(0)("Shares Short") = CDbl(oView.Item(0)("Shares Short")) + Math.Abs(CLng(mdtPositions.Rows.Item(nRowNum)("Quantity")))
                        oView.Item(0)("Value Shorts") = CDbl(oView.Item(0)("Value Shorts")) + CSng(mdtPositions.Rows.Item(nRowNum)("Last Price")) * Math.Abs(CLng(mdtPositions.Rows.Item(nRowNum)("Quantity")))
                    End If
                    ' The earliest entry date is kept, so a pending position dated at or before
                    ' the cutoff makes the whole group show Pending.
                    vTemp = mdtPositions.Rows.Item(nRowNum)("Entry Date")
                    If vTemp < CDate(oView.Item(0)("Entry Date")) Then
                        oView.Item(0)("Entry Date") = vTemp
                    End If
                End If
            Next
        Finally
            If Not oView Is Nothing Then oView.Dispose()
        End Try

    End Sub

    Private Function GetGroupField() As String

        ' Returns the positions column that holds the group name for the checked mode; an empty
        ' name tells the callers that no grouping applies.
        Select Case True
            Case optDisplayAll.Checked
                Return ""
            Case optDisplayOptions.Checked
                Return "UnderlierSymbol"
            Case optDisplayBasket.Checked
                Return "Basket"
            Case optDisplayThrottle.Checked
                Return "Throttle"
            Case Else
                Return ""
        End Select

    End Function

    Private Function GetGroup(ByVal oPosition As IPosition) As String

        ' Returns the group value for one position under the same cases as GetGroupField, so it
        ' agrees with the matching column of a stored row.
        Select Case True
            Case optDisplayAll.Checked
                Return ""
            Case optDisplayOptions.Checked
                Return oPosition.UnderlyerSymbol
            Case optDisplayBasket.Checked
                Return GetBasketID(oPosition)
            Case optDisplayThrottle.Checked
                Return GetThrottleID(oPosition)
            Case Else
                Return ""
        End Select

    End Function

    Private Function GetBasketID(ByVal oPosition As IPosition) As String

        ' Both ID lookups go through the trade plan manager, keyed by the broker.
        Return moTradePlanManager.GetBasketID(moBroker.Broker, oPosition)

    End Function

    Private Function GetThrottleID(ByVal oPosition As IPosition) As String

        Return moTradePlanManager.GetThrottleID(moBroker.Broker, oPosition)

    End Function

    Private Function IsOptionPosition(ByVal oPosition As IPosition) As Boolean

        ' Option contracts always count as option positions.
        If oPosition.SymbolType = enuSymbolType.enuSymbolTypeOption Then Return True

        Using oView As New DataView(mdtPositions)
            With oView
                ' Otherwise counts rows already in the table with the same account and underlier:
                ' two such rows give True, one gives False. The position being added is not
                ' counted, since its row is only added after this call.
                .RowFilter = "[Account Name] = '" & SQLFixup(oPosition.AccountName) & "' AND [UnderlierSymbol]='" & SQLFixup(oPosition.UnderlyerSymbol) & "'"
            End With

            Return oView.Count > 1
        End Using

    End Function

    Friend Sub ChangeAccount(ByVal oAccount As IAccount)

        msAccountName = oAccount.AccountName
        ' Sets the account filter on the grouping and positions views, replacing any filter set by
        ' a grouping selection; the transactions view keeps its filter.
        mdvGrouping.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"
        mdvPositions.RowFilter = "[Account Name] = '" & SQLFixup(msAccountName) & "'"

        'Clear the selections
        moGridPositions.SelectRow(-1)
        moGridGrouping.SelectRow(-1)

    End Sub

#End Region

End Class
