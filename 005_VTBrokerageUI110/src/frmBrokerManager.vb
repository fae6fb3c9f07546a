' Hosts the portfolio window. It shows one account's orders, positions, cash transactions and
' equity curve through seven embedded controls, and passes messages both ways between them and an
' owning object. User actions raised by the controls are re-raised as this form's own events, some
' only after a Yes/No confirmation, so the owner does the actual broker work. Broker notifications
' arrive through the three notify interfaces and the public "Added" methods, and are pushed back
' down into the matching control. Initialize must run before the form loads or receives any
' account data, because it creates the account list and stores the parent handle. Closing only
' hides the window until Shutdown sets the shutdown flag, saves the layout and closes it for real.
Imports System.ComponentModel
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports VelnoMex.CDBUtils
Imports SyvaNo.CFormUtils
Imports ZenveLor.modLocalize

Public Class frmBrokerManager
    Inherits ZenveLor.frmBase
    Implements ZenveLor.IAccountEventsNotify
    Implements ZenveLor.IOrderEventsNotify
    Implements ZenveLor.IPositionEventsNotify

    ''' <summary>
    ''' Raised with no arguments when the accounts control asks for a new account. This form only
    ''' relays the request; the listener creates the account and reports it back through
    ''' AccountAdded.
    ''' </summary>
    Public Event OnAccountAdd()

    ''' <summary>
    ''' Raised whenever the combo selection moves to a valid account. This includes moves made in
    ''' code by AccountAdded, AccountRemoved and AccountDefaultChanged, not just clicks.
    ''' </summary>
    Public Event OnAccountChanged(ByVal sAccountName As String)

    Public Event OnAccountUpdate(ByVal sAccountName As String)

    ''' <summary>
    ''' Raised only after the operator confirms the removal. The UI is cleaned up later, when the
    ''' owner calls back through IAccountEventsNotify.AccountRemoved.
    ''' </summary>
    Public Event OnAccountRemove(ByVal sAccountName As String)

    Public Event OnAccountImport(ByVal sAccountName As String)

    Public Event OnTransactionAdd(ByVal sAccountName As String)

    ''' <summary>
    ''' nTransactionNumber 0 is never relayed, because ctlCashTransactions_OnTransactionDelete
    ''' blocks it as the opening-balance entry.
    ''' </summary>
    Public Event OnTransactionDelete(ByVal sAccountName As String, ByVal nTransactionNumber As Integer)

    Public Event OnTransactionEdit(ByVal sAccountName As String, ByVal nTransactionNumber As Integer)

    ''' <summary>
    ''' Raised from two places: on an account change while the equity tab page is still present, and
    ''' each time that tab is selected. The result comes back through EquityCurveUpdated.
    ''' </summary>
    Public Event OnCalculateEquity(ByVal sAccountName As String)

    Public Event OnCancelAllOrdersByAcct(ByVal sAccountName As String)

    Public Event OnCancelOrder(ByVal sOrderNumber As String)

    Public Event OnEditOrder(ByVal sOrderNumber As String)

    Public Event OnPlaceOrder(ByVal sAccountName As String)

    Public Event OnDeleteOrder(ByVal sOrderNumber As String)

    Public Event OnOpenPosition(ByVal sAccountName As String, ByVal bHistorical As Boolean)

    ''' <summary>
    ''' bHistorical tells the listener whether the position came from the open-positions control
    ''' (False expected) or the history control; both share one handler below.
    ''' </summary>
    Public Event OnEditPosition(ByVal oPosition As ZenveLor.IPosition, ByVal bHistorical As Boolean)

    Public Event OnCloseAllPositions()

    Public Event OnCloseAllPositionsByAcct(ByVal sAccountName As String)

    ''' <summary>
    ''' The account, manager ID, symbol, country, exchange and symbol type together identify which
    ''' open position to close. They are passed on exactly as the open-positions control supplied
    ''' them.
    ''' </summary>
    Public Event OnClosePosition(ByVal sAccountName As String, ByVal sManagerID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType)

    Public Event OnHistoricalPositionAdded(ByVal oPosition As ZenveLor.IPosition)

    Public Event OnPositionUpdated(ByVal oPosition As ZenveLor.IPosition, ByVal bHistorical As Boolean)

    ''' <summary>
    ''' bConfirm is passed through untouched from the originating control; this form shows no
    ''' confirmation of its own for removals.
    ''' </summary>
    Public Event OnPositionRemoved(ByVal oPosition As ZenveLor.IPosition, ByVal bHistorical As Boolean, ByVal bConfirm As Boolean)

    ''' <summary>
    ''' Never raised for cash-equivalent symbols; Event_OnChartSymbol filters them out before
    ''' raising.
    ''' </summary>
    Public Event OnChartSymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType)

#Region "Class_Members"

#Region "ctl_Objects"

    ''' <summary>
    ''' Each control is created with the form, and WithEvents lets the Handles clauses below route
    ''' its events here. InitializeNSComponents sizes each one to its placeholder label.
    ''' </summary>
    Private WithEvents ctlOpenOrders As New ctlOpenOrders
    Private WithEvents ctlHistOrders As New ctlHistOrders
    Private WithEvents ctlOpenPositions As New ctlOpenPositions
    Private WithEvents ctlAccounts As New ctlAccounts
    Private WithEvents ctlHistPositions As New ctlHistPositions
    Private WithEvents ctlCashTransactions As New ctlCashTransactions
    Private WithEvents ctlEquityCurve As New ctlEquityCurve

#End Region

#Region "Account_Variables"

    ''' <summary>
    ''' Maps account name to account number. It is created only in Initialize. The combo box holds
    ''' the same names sorted with the same default string ordering, so a combo index equals the key
    ''' index here; cmbAccount_SelectedIndexChanged and AccountsAdded depend on that match.
    ''' </summary>
    Private mcolAccounts As SortedList(Of String, String)

#End Region

#Region "Flow_Control_Variables"

    Private mbHookInstalled As Boolean
    ''' <summary>
    ''' Stays False for the life of the window until Shutdown sets it. While False, every close
    ''' request only hides the form.
    ''' </summary>
    Private mbShutdown As Boolean

#End Region

#Region "Message_Variables"

    Private msAccountHandle As String
    Private msOrderHandle As String
    Private msPositionHandle As String

#End Region

    'nt window handles
    Private mnParentHandle As Integer

#End Region

    ''' <summary>
    ''' Sets the localized captions and tab tooltips through TL. The history-positions tab caption
    ''' is set later by Initialize, because its wording depends on the broker type.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Portfolio")
        fraAccount.Text = TL("Account")
        lblAccount.Text = TL("Name:")
        lblNumber.Text = TL("Number:")
        tpOpenOrderInfo.Text = TL("Open Orders")
        tpHistOrderInfo.Text = TL("Order History")
        tpOpenPositionInfo.Text = TL("Open Positions")
        tpAccountInfo.Text = TL("Account")
        tpCashTransInfo.Text = TL("Cash Transactions")
        cmdClose.Text = TL("&Close")

        ttControlTips.SetToolTip(tpOpenOrderInfo, TL("Open Order information for Dalriza Brokerage."))
        ttControlTips.SetToolTip(tpHistOrderInfo, TL("Historical Order information for Dalriza Brokerage."))
        ttControlTips.SetToolTip(tpOpenPositionInfo, TL("Open Position information for Dalriza Brokerage."))
        ttControlTips.SetToolTip(tpHistPositionInfo, TL("Historical Position information for Dalriza Brokerage."))
        ttControlTips.SetToolTip(tpAccountInfo, TL("Account information for Dalriza Brokerage."))
        ttControlTips.SetToolTip(tpCashTransInfo, TL("Cash Transaction information for Dalriza Brokerage."))
    End Sub

    ''' <summary>
    ''' Each data control copies its size from a placeholder label on the form. This lets the
    ''' designer lay out labels while the real controls are created in code.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlOpenOrders.SetControlSize(lblctlOpenOrders)
        ctlHistOrders.SetControlSize(lblctlHistOrders)
        ctlOpenPositions.SetControlSize(lblctlOpenPositions)
        ctlHistPositions.SetControlSize(lblctlHistPositions)
        ctlAccounts.SetControlSize(lblctlAccounts)
        ctlCashTransactions.SetControlSize(lblctlCashTransactions)
        ctlEquityCurve.SetControlSize(lblctlEquityCurve)
    End Sub

    ''' <summary>
    ''' Load runs when the window is first shown. It uses mnParentHandle, which is only assigned in
    ''' Initialize, so Initialize has to be called before the first Show.
    ''' </summary>
    Private Sub frmBrokerManager_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim sEmail As String = String.Empty
        Try
            Dim oIni As VelnoMex.CIni
            oIni = New VelnoMex.CIni(BrokerageDBPath, INITableName)

            ' Attaches this window to the parent window handle passed to Initialize.
            SetParentWindow(mnParentHandle, Me.Handle.ToInt32)

            'restore the location and size
            oIni.RestoreFormPosition(Me, Me.Location, Me.Size)

            oIni.Dispose()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub frmBrokerManager_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        Dim sEmail As String = String.Empty
        Try
            ' Cancelling the close keeps the form and all its controls alive. The Show methods can
            ' then bring it back with its data intact.
            If Not mbShutdown Then
                'just hide from the operator
                Me.Hide()
                e.Cancel = True
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdClose.Click
        Dim sEmail As String = String.Empty
        Try
            ' Goes through the Closing handler, so before Shutdown this only hides the window.
            Me.Close()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub cmbAccount_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAccount.SelectedIndexChanged
        Dim sEmail As String = String.Empty


        Try

            ' SelectedIndex is -1 while the combo is cleared during a rebuild; the upper bound
            ' guards against a combo that briefly holds more items than the list.
            If cmbAccount.SelectedIndex >= 0 AndAlso cmbAccount.SelectedIndex < mcolAccounts.Count Then
                ' The combo and mcolAccounts are sorted the same way, so the index maps straight
                ' to a key. For example, with accounts "Alpha", "Beta" and "Gamma", index 1 gives
                ' "Beta".
                Dim sAccount As String = mcolAccounts.Keys(cmbAccount.SelectedIndex)

                'if you change the account in the list, update the account info screen aspects belonging to the account
                RaiseEvent OnAccountChanged(sAccount)

                lblNumberValue.Text = mcolAccounts(sAccount)
                ' An empty account number blanks the caption, so no dangling "Number:" label shows
                ' beside an empty value.
                lblNumber.Text = IIf(mcolAccounts(sAccount) <> "", "Number:", "")

                'if a currently open tab is the equity curve, we have to recalculate it here
                If tabBrokerAreas.Contains(tpEquityCurveInfo) = True Then
                    ' The busy cursor is reset in Finally, so it is restored even if a listener
                    ' throws during the recalculation.
                    goMouse.Busy()
                    Try
                        RaiseEvent OnCalculateEquity(sAccount)
                    Finally
                        goMouse.Done()
                    End Try
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

#Region "Account_Events"

    Private Sub ctlAccounts_OnAccountAdd() Handles ctlAccounts.OnAccountAdd
        Dim sEmail As String = String.Empty
        Try
            ' Straight relay; the listener is expected to report the new account back through
            ' AccountAdded.
            RaiseEvent OnAccountAdd()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlAccounts_OnAccountEdit(ByVal sAccountName As String) Handles ctlAccounts.OnAccountEdit
        Dim sEmail As String = String.Empty
        Try
            'Tell the higher levels of the system to update the account. All listening elements of the system should be bound to picking up the update
            RaiseEvent OnAccountUpdate(sAccountName)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlAccounts_OnAccountRemove(ByVal sAccountName As String) Handles ctlAccounts.OnAccountRemove
        Dim sEmail As String = String.Empty
        Try
            'Confirm the request (not implemented in all places previously)
            If MsgBox(TL("Are you sure you want to remove account: '%1'?", sAccountName), MsgBoxStyle.YesNo, TL("Confirm Account Removal")) = MsgBoxResult.Yes Then
                'Allow Broker to remove the account from the system. This also triggers AccntEvents that then act on Account Remove events as needed involved in this project.
                RaiseEvent OnAccountRemove(sAccountName)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlAccounts_OnAccountImport(ByVal sAccountName As String) Handles ctlAccounts.OnAccountImport
        Dim sEmail As String = String.Empty
        Try
            'Tell the higher levels of the system to update the account. All listening elements of the system should be bound to picking up the update
            RaiseEvent OnAccountImport(sAccountName)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

#End Region

#Region "Cash_Transaction_Events"

    Private Sub ctlCashTransactions_OnTransactionAdd(ByVal sAccountName As String) Handles ctlCashTransactions.OnTransactionAdd
        Dim sEmail As String = String.Empty
        Try
            ' Relayed unconfirmed; the transaction list refreshes through later account updates
            ' rather than here.
            RaiseEvent OnTransactionAdd(sAccountName)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlCashTransactions_OnTransactionDelete(ByVal sAccountName As String, ByVal nTransactionNumber As Integer) Handles ctlCashTransactions.OnTransactionDelete
        Dim sEmail As String = String.Empty
        Try
            ' Transaction number 0 is treated as the opening-balance entry and can never be
            ' deleted. For example, a delete request for number 0 only shows the denial box, while
            ' number 3 goes on to the Yes/No prompt.
            If nTransactionNumber = 0 Then
                MsgBox(TL("You cannot delete the transaction defining the opening balance on the account."), MsgBoxStyle.OkOnly, TL("Transaction Cancellation Denied"))
            Else
                If MsgBox(TL("Are you sure you want to delete the selected transaction?"), MsgBoxStyle.YesNo, TL("Confirm Transaction Cancellation")) = MsgBoxResult.Yes Then
                    RaiseEvent OnTransactionDelete(sAccountName, nTransactionNumber)
                End If
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlCashTransactions_OnTransactionEdit(ByVal sAccountName As String, ByVal nTransactionNumber As Integer) Handles ctlCashTransactions.OnTransactionEdit
        Dim sEmail As String = String.Empty
        Try
            ' Edits are relayed with no checks, including edits to transaction 0.
            RaiseEvent OnTransactionEdit(sAccountName, nTransactionNumber)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

#End Region

#Region "Open_Order_Events"

    Private Sub ctlOpenOrders_OnCancelAllOrdersByAcct(ByVal sAccountName As String) Handles ctlOpenOrders.OnCancelAllOrdersByAcct
        Dim sEmail As String = String.Empty
        Try
            ' Bulk cancel per account always asks first, naming the account in the prompt.
            If MsgBox(TL("Are you sure you want to cancel all orders under account: '%1'?", sAccountName), MsgBoxStyle.YesNo, TL("Confirm Order Cancellation")) = MsgBoxResult.Yes Then
                RaiseEvent OnCancelAllOrdersByAcct(sAccountName)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlOpenOrders_OnCancelOrder(ByVal sOrderNumber As String) Handles ctlOpenOrders.OnCancelOrder
        Dim sEmail As String = String.Empty
        Try
            ' Single cancels are confirmed here too, but the prompt does not show the order
            ' number.
            If MsgBox(TL("Are you sure you want to cancel the selected order?"), MsgBoxStyle.YesNo, TL("Confirm Order Cancellation")) = MsgBoxResult.Yes Then
                RaiseEvent OnCancelOrder(sOrderNumber)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    ''' <summary>
    ''' Deleting a history order is relayed with no confirmation; the row disappears only when
    ''' OrderHistoryRemoved is called back.
    ''' </summary>
    Private Sub ctlHistOrders_OnDeleteOrder(ByVal sOrderNumber As String) Handles ctlHistOrders.OnDeleteOrder
        Dim sEmail As String = String.Empty
        Try
            RaiseEvent OnDeleteOrder(sOrderNumber)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlOpenOrders_OnEditOrder(ByVal sOrderNumber As String) Handles ctlOpenOrders.OnEditOrder
        Dim sEmail As String = String.Empty
        Try
            ' Relayed unchanged; the updated order returns through the replace notifications.
            RaiseEvent OnEditOrder(sOrderNumber)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub
    Private Sub ctlOpenOrders_OnPlaceOrder(ByVal sAccountName As String) Handles ctlOpenOrders.OnPlaceOrder
        Dim sEmail As String = String.Empty
        Try
            ' The account name comes from the open-orders control. The new order reaches the grid
            ' through OrderPlaced or OrderAcknowledged.
            RaiseEvent OnPlaceOrder(sAccountName)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

#End Region

#Region "Open_Position_Events"

    Private Sub ctlOpenPositions_OnCloseAllPositions() Handles ctlOpenPositions.OnCloseAllPositions
        Dim sEmail As String = String.Empty
        Try
            ' Closing every position across all accounts needs an explicit Yes.
            If MsgBox(TL("Are you sure you want to close all open positions?"), MsgBoxStyle.YesNo, TL("Confirm Position Closure")) = MsgBoxResult.Yes Then
                RaiseEvent OnCloseAllPositions()
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlOpenPositions_OnCloseAllPositionsByAcct(ByVal sAccountName As String) Handles ctlOpenPositions.OnCloseAllPositionsByAcct
        Dim sEmail As String = String.Empty
        Try
            ' Same confirmation pattern as the global close, but limited to one account.
            If MsgBox(TL("Are you sure you want to close all positions under account: '%1'?", sAccountName), MsgBoxStyle.YesNo, TL("Confirm Position Closure")) = MsgBoxResult.Yes Then
                RaiseEvent OnCloseAllPositionsByAcct(sAccountName)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlOpenPositions_OnClosePosition(ByVal sAccountName As String, ByVal sManagerID As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Handles ctlOpenPositions.OnClosePosition
        Dim sEmail As String = String.Empty
        Try
            ' A single close is relayed without a prompt from this form.
            RaiseEvent OnClosePosition(sAccountName, sManagerID, sSymbol, sCountry, sExchange, nSymbolType)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    ''' <summary>
    ''' One handler serves both position controls. bHistorical, supplied by the raising control, is
    ''' how the listener tells them apart.
    ''' </summary>
    Private Sub ctlPositions_OnOpenPosition(ByVal sAccountName As String, ByVal bHistorical As Boolean) Handles ctlOpenPositions.OnOpenPosition, ctlHistPositions.OnOpenPosition
        Dim sEmail As String = String.Empty
        Try
            RaiseEvent OnOpenPosition(sAccountName, bHistorical)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by both position controls; the position object is passed on as is.
    ''' </summary>
    Private Sub ctlPositions_OnEditPosition(ByVal oPosition As ZenveLor.IPosition, ByVal bHistorical As Boolean) Handles ctlOpenPositions.OnEditPosition, ctlHistPositions.OnEditPosition
        Dim sEmail As String = String.Empty
        Try
            RaiseEvent OnEditPosition(oPosition, bHistorical)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

#End Region

#Region "History_Position_Events"

    Private Sub ctlPositions_OnPositionRemoved(ByVal oPosition As ZenveLor.IPosition, ByVal bHistorical As Boolean, ByVal bConfirm As Boolean) Handles ctlOpenPositions.OnPositionRemoved, ctlHistPositions.OnPositionRemoved
        Dim sEmail As String = String.Empty
        Try
            ' No prompt here; bConfirm carries the originating control's choice to the listener.
            RaiseEvent OnPositionRemoved(oPosition, bHistorical, bConfirm)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

    Private Sub ctlPositions_OnHistoricalPositionUpdated(ByVal oPosition As ZenveLor.IPosition, ByVal bHistorical As Boolean) Handles ctlOpenPositions.OnPositionUpdated, ctlHistPositions.OnPositionUpdated
        Dim sEmail As String = String.Empty
        Try
            ' Shared by both position controls even though the name mentions history; bHistorical
            ' distinguishes them.
            RaiseEvent OnPositionUpdated(oPosition, bHistorical)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

#End Region

#Region "Chart_Symbol_Events"

    ''' <summary>
    ''' One handler serves all four order and position controls, so any row in those grids can ask
    ''' for a chart.
    ''' </summary>
    Private Sub Event_OnChartSymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) Handles ctlHistPositions.OnChartSymbol, ctlOpenPositions.OnChartSymbol, ctlOpenOrders.OnChartSymbol, ctlHistOrders.OnChartSymbol
        Dim sEmail As String = String.Empty
        Try
            ' Cash-equivalent rows have nothing to chart, so the request is dropped silently.
            If nSymbolType = ZenveLor.enuSymbolType.enuCashEq Then
                Exit Sub
            End If

            ' The cursor stays busy while listeners build the chart and is reset in Finally.
            goMouse.Busy()
            Try
                RaiseEvent OnChartSymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
            Finally
                goMouse.Done()
            End Try

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

#End Region

    Private Sub tabBrokerAreas_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabBrokerAreas.SelectedIndexChanged
        Dim sEmail As String = String.Empty
        Try
            'every time to this tab, the graph has to recalc to reflect perhaps disposal of positions outside of this application
            If tabBrokerAreas.SelectedTab Is tpEquityCurveInfo Then
                ' With no account selected there is nothing to calculate, and the tab shows
                ' whatever was drawn before.
                If cmbAccount.SelectedItem IsNot Nothing Then
                    ' The combo items are the account names, so ToString gives the same key used
                    ' elsewhere.
                    Dim sAccount As String = cmbAccount.SelectedItem.ToString
                    goMouse.Busy()
                    Try
                        RaiseEvent OnCalculateEquity(sAccount)
                    Finally
                        goMouse.Done()
                    End Try
                End If
            ElseIf tabBrokerAreas.SelectedIndex = 4 Then 'bug fix, focus not retained
                ctlHistPositions.Focus()
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, True)
        End Try
    End Sub

#Region "Public_Methods"
    ''' <summary>
    ''' Must be called once before the form is shown or any account data arrives. It builds the
    ''' account list, stores the parent handle, initializes each control with the shared settings
    ''' object, and removes tab pages that do not apply to the broker type.
    ''' </summary>
    Public Sub Initialize(ByVal bVirtualBroker As Boolean, ByVal bTranscend As Boolean, ByVal bGXIB As Boolean, ByVal bDalveDex As Boolean,
           ByVal oBroker As ZenveLor.IBrokerClient, ByVal oTradePlanManager As ZenveLor.ITradePlanManager, ByVal oOTUtility As ZenveLor.IOTUtility,
           ByVal nParentHandle As Integer)

        Dim sEmail As String = String.Empty
        Try
            Dim oIni As VelnoMex.CIni
            oIni = New VelnoMex.CIni(BrokerageDBPath, INITableName)


            ' Creating a fresh list here discards any accounts from an earlier call; the combo is
            ' cleared below to match.
            mcolAccounts = New SortedList(Of String, String)
            ' Kept for the Load handler, which uses it to set the parent window.
            mnParentHandle = nParentHandle

            'set UI items depending on broker in use
            lblNumber.Visible = Not bVirtualBroker
            lblNumberValue.Visible = Not bVirtualBroker
            'now initialize the UI elements
            cmbAccount.Items.Clear()

            ' The accounts control gets the broker-type flags but not the settings object.
            ctlAccounts.Initialize(bVirtualBroker, bTranscend, bGXIB, bDalveDex)

            ' The order, cash and history controls share the one settings object opened above,
            ' which is disposed once they are all initialized.
            ctlOpenOrders.Initialize(oIni, bVirtualBroker)
            ctlHistOrders.Initialize(oIni, bVirtualBroker)
            ctlCashTransactions.Initialize(oIni, bVirtualBroker)

            ' Only the open-positions control receives the broker client, trade-plan manager and
            ' utility objects.
            ctlOpenPositions.Initialize(oIni, oBroker, oTradePlanManager, oOTUtility, bVirtualBroker)
            ctlHistPositions.Initialize(oIni, bVirtualBroker)

            'restore the location and size
            oIni.RestoreFormPosition(Me, Me.Location, Me.Size)

            oIni.Dispose()

            ' Only the history-positions caption changes with bTranscend; the page itself is
            ' always kept.
            If bTranscend Then
                tpHistPositionInfo.Text = TL("Closed Positions")
            Else
                tpHistPositionInfo.Text = TL("Position History")
            End If


            'only allows equity curve for paper broker -> NOTE that the brokers CalculateEquityCurve() function does
            '           not currently check for real brokers, it simply calculates what by rights must be the paper curve
            '           so I need to VERY CAREFULLY pay attention to the value of PaperBased in the concrete Brokers if I change the concrete code!!!
            If oBroker.PaperBased = False Then
                tabBrokerAreas.TabPages.Remove(tpEquityCurveInfo)
            End If

            ' The cash transactions page is removed for the virtual and the bTranscend brokers.
            If bVirtualBroker OrElse bTranscend Then
                tabBrokerAreas.TabPages.Remove(tpCashTransInfo)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    Public Sub Shutdown()
        Dim sEmail As String = String.Empty
        Try
            ' Terminate saves the layout while the form is still valid; the flag is set afterwards
            ' so that Close is no longer cancelled by the Closing handler.
            Terminate()

            mbShutdown = True
            Me.Close()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    Public Sub ShowAccountInfo()
        Dim sEmail As String = String.Empty
        Try
            ' Selecting the tab before Show makes the window open on that page.
            tabBrokerAreas.SelectedTab = tpAccountInfo

            'show the window
            Me.Show()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    Public Sub ShowPositionInfo()
        Dim sEmail As String = String.Empty
        Try
            tabBrokerAreas.SelectedTab = tpOpenPositionInfo

            'show the window
            Me.Show()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    Public Sub ShowOrderInfo()
        Dim sEmail As String = String.Empty
        Try
            tabBrokerAreas.SelectedTab = tpOpenOrderInfo

            'show the window
            Me.Show()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shown as an information box, not logged; the log calls are only for exceptions raised while
    ''' showing it.
    ''' </summary>
    Public Sub ShowError(ByVal sError As String)
        Dim sEmail As String = String.Empty
        Try
            MsgBox(sError, MsgBoxStyle.Information, TL("Portfolio Message"))

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub
#End Region

#Region "Private_Methods"

    ''' <summary>
    ''' Each data control gets the same settings object to save its state, then the form position is
    ''' saved and the object disposed. The accounts and equity curve controls are not given a
    ''' Terminate call.
    ''' </summary>
    Private Sub Terminate()
        Dim oIni As New VelnoMex.CIni(BrokerageDBPath, INITableName)

        ctlOpenOrders.Terminate(oIni)
        ctlHistOrders.Terminate(oIni)
        ctlOpenPositions.Terminate(oIni)
        ctlHistPositions.Terminate(oIni)
        ctlCashTransactions.Terminate(oIni)

        'save the location and size
        oIni.SaveFormPosition(Me)
        oIni.Dispose()
    End Sub

#End Region

#Region "Account_Events"

    ''' <summary>
    ''' Bulk load: each account goes through AccountAdded, which rebuilds the combo every time. The
    ''' default account is then selected.
    ''' </summary>
    Public Sub AccountsAdded(ByVal colAccounts As ZenveLor.IAccountCollection)
        Dim sEmail As String = String.Empty
        Dim oAccount As ZenveLor.IAccount

        Try
            'add the accounts
            For Each oAccount In colAccounts.Accounts
                AccountAdded(oAccount)
            Next

            'select the default account
            If colAccounts.DefaultAccount IsNot Nothing Then
                ' IndexOfKey returns -1 when the default name is missing, which clears the combo
                ' selection. When it is found, the index is valid for the combo because both lists
                ' sort the same way.
                cmbAccount.SelectedIndex = mcolAccounts.IndexOfKey(colAccounts.DefaultAccount.AccountName)
                ' Besides pointing every control at the default account, this sets the combo
                ' selection again by name.
                AccountDefaultChanged(colAccounts.DefaultAccount)
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one account to the name-to-number list and rebuilds the combo in sorted order. It then
    ''' selects the new account, which raises OnAccountChanged through the selection handler, and
    ''' refreshes the delete button and number label.
    ''' </summary>
    Public Sub AccountAdded(ByVal oAccount As ZenveLor.IAccount) Implements ZenveLor.IAccountEventsNotify.AccountAdded
        Dim sEmail As String = String.Empty
        Dim colAccounts As New List(Of String)

        Try
            'remember the account
            If Not mcolAccounts.ContainsKey(oAccount.AccountName) Then
                mcolAccounts.Add(oAccount.AccountName, oAccount.AccountNumber)
            End If

            'fill the accounts with the new addition
            colAccounts.AddRange(mcolAccounts.Keys)
            colAccounts.Sort()

            cmbAccount.Items.Clear()
            cmbAccount.Items.AddRange(colAccounts.ToArray)
            ' Setting SelectedItem to the new name moves the selection there and fires
            ' SelectedIndexChanged, which raises OnAccountChanged.
            cmbAccount.SelectedItem = oAccount.AccountName 'move to that account

            'update the account
            ctlAccounts.EnableDelete(mcolAccounts.Count > 1)
            ' Only refreshes the display if the accounts control is already showing this account;
            ' see AccountUpdated.
            AccountUpdated(oAccount)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    ''' <summary>
    ''' Points every control at the new default account, then syncs the combo by name. If the name
    ''' is not in the combo, IndexOf gives -1 and the selection is cleared.
    ''' </summary>
    Private Sub AccountDefaultChanged(ByVal oAccount As ZenveLor.IAccount) Implements ZenveLor.IAccountEventsNotify.AccountDefaultChanged
        ctlAccounts.ChangeAccount(oAccount)
        ctlCashTransactions.ChangeAccount(oAccount)
        ctlHistOrders.ChangeAccount(oAccount)
        ctlHistPositions.ChangeAccount(oAccount)
        ctlOpenOrders.ChangeAccount(oAccount)
        ctlOpenPositions.ChangeAccount(oAccount)
        ctlEquityCurve.ChangeAccount(oAccount)

        cmbAccount.SelectedIndex = cmbAccount.Items.IndexOf(oAccount.AccountName)
    End Sub

    ''' <summary>
    ''' Drops the account from the list, rebuilds the combo while keeping the prior selection where
    ''' possible, updates the delete button, and then purges the account's rows from every data
    ''' control.
    ''' </summary>
    Private Sub AccountRemoved(ByVal oAccount As ZenveLor.IAccount) Implements ZenveLor.IAccountEventsNotify.AccountRemoved
        Dim colAccounts As New List(Of String)
        Dim sSelectedAccount As String

        'clear the name
        If mcolAccounts.ContainsKey(oAccount.AccountName) Then
            mcolAccounts.Remove(oAccount.AccountName)
        End If

        'remember who we are at
        sSelectedAccount = TryCast(cmbAccount.SelectedItem, String)

        'fill the accounts
        colAccounts.AddRange(mcolAccounts.Keys)
        colAccounts.Sort()

        cmbAccount.Items.Clear()
        cmbAccount.Items.AddRange(colAccounts.ToArray)

        ' With no accounts left, the combo stays empty and nothing is selected.
        If cmbAccount.Items.Count > 0 Then
            ' Falls back to the first account when nothing was selected or when the removed
            ' account was the selected one. For example, removing "Beta" while "Beta" is selected
            ' among Alpha, Beta and Gamma selects "Alpha".
            If sSelectedAccount Is Nothing OrElse sSelectedAccount.Length <= 0 OrElse Not mcolAccounts.ContainsKey(sSelectedAccount) Then
                cmbAccount.SelectedIndex = 0
            Else
                cmbAccount.SelectedItem = sSelectedAccount
            End If
        End If

        'update the account
        ctlAccounts.EnableDelete(mcolAccounts.Count > 1)
        ' The removed account object is passed on; the accounts control only redraws if it still
        ' shows that same name.
        AccountUpdated(oAccount)

        ctlAccounts.EnableDelete(mcolAccounts.Count > 1)

        'now remove all items associated with the account
        ctlOpenOrders.RemoveByAccount(oAccount.AccountName)
        ctlHistOrders.RemoveByAccount(oAccount.AccountName)
        ctlOpenPositions.RemoveByAccount(oAccount.AccountName)
        ctlHistPositions.RemoveByAccount(oAccount.AccountName)
        ctlCashTransactions.RemoveByAccount(oAccount.AccountName)
    End Sub

    ''' <summary>
    ''' Redraws the account display only when the update is for the account the accounts control is
    ''' currently showing, so updates for background accounts change nothing here.
    ''' </summary>
    Private Sub AccountUpdated(ByVal oAccount As ZenveLor.IAccount) Implements ZenveLor.IAccountEventsNotify.AccountUpdated
        'don't screw with the account number, simply redraw the UI elements
        If StrComp(ctlAccounts.AccountName, oAccount.AccountName, vbTextCompare) = 0 Then
            ctlAccounts.UpdateAccount(oAccount)
            ctlCashTransactions.UpdateAccount(oAccount)


            'get the account number
            If oAccount.AccountNumber.Length > 0 Then
                lblNumber.Text = "Number:"
                lblNumberValue.Text = oAccount.AccountNumber
            Else
                lblNumber.Text = ""
                lblNumberValue.Text = ""
            End If

        End If
    End Sub

    ''' <summary>
    ''' Moves every control to the given account but leaves the combo selection alone, unlike
    ''' AccountDefaultChanged. The combo handler calls into this path indirectly through
    ''' OnAccountChanged.
    ''' </summary>
    Public Sub AccountChanged(ByVal oAccount As ZenveLor.IAccount) Implements ZenveLor.IAccountEventsNotify.AccountChanged
        Dim sEmail As String = String.Empty
        Try

            'Ctrls on this page of the Broker Manager need to be modified when acct changes
            ctlAccounts.ChangeAccount(oAccount)
            ctlCashTransactions.ChangeAccount(oAccount)
            ctlOpenOrders.ChangeAccount(oAccount)
            ctlHistOrders.ChangeAccount(oAccount)
            ctlOpenPositions.ChangeAccount(oAccount)
            ctlHistPositions.ChangeAccount(oAccount)
            ctlEquityCurve.ChangeAccount(oAccount)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    ''' <summary>
    ''' Receives the result of an OnCalculateEquity request and redraws the curve for the given
    ''' account.
    ''' </summary>
    Public Sub EquityCurveUpdated(ByVal oAccount As ZenveLor.IAccount) Implements ZenveLor.IAccountEventsNotify.EquityCurveUpdated
        Dim sEmail As String = String.Empty
        Try
            ctlEquityCurve.UpdateEquityCurve(oAccount)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    ''' <summary>
    ''' All three notify interfaces report the form's Name as their listener name.
    ''' </summary>
    Private ReadOnly Property IAccountEventsNotify_Name() As String Implements ZenveLor.IAccountEventsNotify.Name
        Get
            Return Me.Name
        End Get
    End Property

#End Region

#Region "Open_Order_Events"

    ''' <summary>
    ''' Bulk load of open orders; single orders arrive through OrderPlaced and the notify methods
    ''' below.
    ''' </summary>
    Public Sub OpenOrdersAdded(ByVal colOpenOrders As ZenveLor.IOrderCollection)
        Dim sEmail As String = String.Empty
        Try
            ctlOpenOrders.AddOpenOrders(colOpenOrders)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

#End Region

#Region "History_Order_Events"

    ''' <summary>
    ''' Bulk load of history orders; single additions come through OrderHistoryAdded.
    ''' </summary>
    Public Sub HistOrdersAdded(ByVal colHistOrders As ZenveLor.IOrderCollection)
        Dim sEmail As String = String.Empty
        Try
            ctlHistOrders.AddHistOrders(colHistOrders)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    Private ReadOnly Property IOrderEventsNotify_Name() As String Implements ZenveLor.IOrderEventsNotify.Name
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' An acknowledged order is added the same way as a placed one, so either notification can make
    ''' the order appear in the grid.
    ''' </summary>
    Private Sub OrderAcknowledged(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderAcknowledged
        ctlOpenOrders.AddOpenOrder(oOrder)
    End Sub

    Private Sub OrderExecuting(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderExecuting

    End Sub

    ''' <summary>
    ''' Executed, replace-placed, replace-rejected and submitted orders all refresh the same
    ''' open-order row, and nothing is moved to history here.
    ''' </summary>
    Private Sub OrderExecuted(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderExecuted
        ctlOpenOrders.UpdateOpenOrder(oOrder)
    End Sub

    Private Sub OrderReplacePlaced(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderReplacePlaced
        ctlOpenOrders.UpdateOpenOrder(oOrder)
    End Sub

    Private Sub OrderReplaceRejected(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderReplaceRejected
        ctlOpenOrders.UpdateOpenOrder(oOrder)
    End Sub

    ''' <summary>
    ''' Public counterpart of OrderAcknowledged for callers outside the notify interface; it adds
    ''' the order through the same call.
    ''' </summary>
    Public Sub OrderPlaced(ByVal oOrder As ZenveLor.IOrder)
        Dim sEmail As String = String.Empty
        Try
            ctlOpenOrders.AddOpenOrder(oOrder)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    ''' <summary>
    ''' History removal comes through IOrderEventsNotify and this public method.
    ''' </summary>
    Public Sub OrderHistoryRemoved(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderHistoryRemoved
        ' Removes the row only from the history grid; open orders are removed separately through
        ' OrderRemoved.
        Dim sEmail As String = String.Empty
        Try
            'remove the order from the UI
            ctlHistOrders.RemoveOrder(oOrder)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removal from the open grid is driven only by this notification, not by execution.
    ''' </summary>
    Private Sub OrderRemoved(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderRemoved
        ctlOpenOrders.RemoveOpenOrder(oOrder)
    End Sub

    Private Sub OrderSubmitted(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderSubmitted
        ctlOpenOrders.UpdateOpenOrder(oOrder)
    End Sub

    Private Sub OrderSubmissionError(ByVal oOrder As ZenveLor.IOrder, ByVal sError As String) Implements ZenveLor.IOrderEventsNotify.OrderSubmissionError

    End Sub

    ''' <summary>
    ''' New history rows appear one at a time here; the open-order row is not touched.
    ''' </summary>
    Private Sub OrderHistoryAdded(ByVal oOrder As ZenveLor.IOrder) Implements ZenveLor.IOrderEventsNotify.OrderHistoryAdded
        ctlHistOrders.AddHistOrder(oOrder)
    End Sub
#End Region

#Region "Open_Position_Events"

    ''' <summary>
    ''' Bulk load of open positions; single changes come through the IPositionEventsNotify methods
    ''' below.
    ''' </summary>
    Public Sub OpenPositionsAdded(ByVal colOpenPositions As ZenveLor.IPositionCollection)
        Dim sEmail As String = String.Empty
        Try
            ctlOpenPositions.AddOpenPositions(colOpenPositions)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub
#End Region

#Region "History_Position_Events"

    ''' <summary>
    ''' Takes the history collection type, not the open-position collection.
    ''' </summary>
    Public Sub HistPositionsAdded(ByVal colHistPositions As ZenveLor.IPositionHistCollection)
        Dim sEmail As String = String.Empty
        Try
            ctlHistPositions.AddHistPositions(colHistPositions)

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEmail)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEmail, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same name as the account and order listeners.
    ''' </summary>
    Private ReadOnly Property IPositionEventsNotify_Name() As String Implements ZenveLor.IPositionEventsNotify.Name
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' Open-position add, remove and update notifications all go only to the open-positions
    ''' control.
    ''' </summary>
    Private Sub PositionAdded(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionAdded
        ctlOpenPositions.AddOpenPosition(oPosition)
    End Sub

    Private Sub PositionRemoved(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionRemoved
        ctlOpenPositions.RemoveOpenPosition(oPosition)
    End Sub

    ''' <summary>
    ''' Full updates and P/L-only updates both go to the same refresh call, so P/L ticks redraw the
    ''' whole row.
    ''' </summary>
    Private Sub PositionUpdated(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionUpdated
        ctlOpenPositions.UpdateOpenPosition(oPosition)
    End Sub

    Private Sub PositionUpdatedPL(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionUpdatedPL
        ctlOpenPositions.UpdateOpenPosition(oPosition)
    End Sub

    ''' <summary>
    ''' History add, remove and update notifications all go only to the history-positions control.
    ''' </summary>
    Private Sub PositionHistoryAdded(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionHistoryAdded
        ctlHistPositions.AddHistPosition(oPosition)
    End Sub

    ''' <summary>
    ''' The history row is removed by the position object passed in; OnPositionRemoved is not raised
    ''' from here.
    ''' </summary>
    Private Sub PositionHistoryRemoved(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionHistoryRemoved
        ctlHistPositions.RemoveHistPosition(oPosition)
    End Sub

    ''' <summary>
    ''' Refreshes an existing history row in place.
    ''' </summary>
    Private Sub PositionHistoryUpdated(ByVal oPosition As ZenveLor.IPosition) Implements ZenveLor.IPositionEventsNotify.PositionHistoryUpdated
        ctlHistPositions.UpdateHistPosition(oPosition)
    End Sub

#End Region

End Class
