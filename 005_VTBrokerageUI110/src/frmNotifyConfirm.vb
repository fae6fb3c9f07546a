' Hosts a ctlNotifyConfirm control holding order notifications and order confirmations, and relays
' traffic to and from it in both directions. Callers push items in through the public Add and
' Remove methods, and the order-notification and account event sources do so through the two
' implemented interfaces; both forward to the control with a bOpen flag that picks its True or
' False side. Events raised by the control are re-raised under this form's own events for the
' owner to handle. Initialize must run before the form loads so the parent handle is set, and
' closing only hides the form until Shutdown sets mbShutdown.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports ZenveLor
Imports VelnoMex
Imports SyvaNo

Public Class frmNotifyConfirm
    Implements IOrderNotificationEventsNotify
    Implements IAccountEventsNotify

    ''' <summary>
    ''' Re-raised from the control's grid double-click, carrying the symbol and chart settings of
    ''' the clicked row.
    ''' </summary>
    Public Delegate Sub OnReplaceChartEventHandler(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Public Event OnReplaceChart As OnReplaceChartEventHandler

    ''' <summary>
    ''' Raised when the control reports OnConfirmOrder, so owners see the confirm action under the
    ''' name OnSubmitOrder with only the order number.
    ''' </summary>
    Public Delegate Sub OnSubmitOrderEventHandler(ByVal sOrderNumber As String)
    Public Event OnSubmitOrder As OnSubmitOrderEventHandler
    ''' <summary>
    ''' Carries the account, symbol, exchange details and date exactly as the control supplied them,
    ''' with no lookup done here.
    ''' </summary>
    Public Delegate Sub OnDeleteOrderNotificationEventHandler(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dDate As Date)
    Public Event OnDeleteOrderNotification As OnDeleteOrderNotificationEventHandler
    Public Delegate Sub OnDeleteOrderConfirmationEventHandler(ByVal sOrderNumber As String)
    Public Event OnDeleteOrderConfirmation As OnDeleteOrderConfirmationEventHandler
    Public Delegate Sub OnNotificationAcknowledgedEventHandler(ByVal oNotification As IOrderNotification)
    Public Event OnNotificationAcknowledged As OnNotificationAcknowledgedEventHandler

    ''' <summary>
    ''' Created with the form, and WithEvents lets the Handles clauses below wire every control
    ''' event without explicit AddHandler calls.
    ''' </summary>
    Private WithEvents ctlNotifyConfirm As New ctlNotifyConfirm
    ''' <summary>
    ''' Set only by Shutdown; while False, the Closing handler cancels the close and hides the form,
    ''' so the same instance survives user closes.
    ''' </summary>
    Private mbShutdown As Boolean
    ''' <summary>
    ''' Stored by Initialize and read in Load, so a form loaded before Initialize passes 0 to
    ''' SetParentWindow.
    ''' </summary>
    Private mnParentHandle As Integer

    ''' <summary>
    ''' Runs every caption and tooltip through TL so the title, button and tooltip follow the active
    ''' language.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Current Order Confirmations")
        Me.cmdClose.Text = TL("&Close")
        Me.ttMain.SetToolTip(Me.cmdClose, TL("Close Current Order Confirmations List."))
    End Sub

    ''' <summary>
    ''' Sizes the hosted control using the label lblctlNotificationConfirmation as reference; Resize
    ''' repeats the same call so the two stay in step.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlBase.SetControlSize(Me.ctlNotifyConfirm, Me.lblctlNotificationConfirmation)
    End Sub

    Private Sub frmNotificationList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Const sPROC As String = "frmNotificationList_Load"
        Dim sNativeMessage As String = String.Empty

        ' The When filter decides which exceptions are handled here; one it rejects is not caught
        ' and passes on to whatever called the handler.
        Try
            Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)

            ' The position is restored before the window is re-parented, and the CIni object is
            ' disposed straight after because nothing else in this handler needs it.
            oIni.RestoreFormPosition(Me, Me.Location, Me.Size)
            oIni.Dispose()
            oIni = Nothing

            CFormUtils.SetParentWindow(mnParentHandle, Me.Handle.ToInt32)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            ' The native text sNativeMessage, handed to the filter, is appended after the managed
            ' stack trace so both appear in one log entry.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub

    Private Sub frmNotificationList_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        Const sPROC As String = "frmNotificationList_Closing"
        Dim sNativeMessage As String = String.Empty

        Try
            ' A user close (Close button or window frame) arrives with mbShutdown False, so Cancel
            ' becomes True and the form is only hidden; after Shutdown the close goes through.
            e.Cancel = Not mbShutdown

            If e.Cancel = False Then
                ' On the real close the control is terminated with the same CIni object that then
                ' saves the form position, and the object is disposed afterwards.
                Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)

                ctlNotifyConfirm.Terminate(oIni)
                oIni.SaveFormPosition(Me)
                oIni.Dispose()
                oIni = Nothing
            Else
                Me.Hide()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub

    Private Sub frmNotificationList_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Const sPROC As String = "frmNotificationList_Resize"
        Dim sNativeMessage As String = String.Empty

        Try
            ctlBase.SetControlSize(Me.ctlNotifyConfirm, Me.lblctlNotificationConfirmation)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Const sPROC As String = "cmdClose_Click"
        Dim sNativeMessage As String = String.Empty

        Try
            Me.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub

    Private Sub ctlNotifyConfirm_OnGridDoubleClick(ByVal sender As Object, ByVal e As VTBrokerageUI110.ctlNotifyConfirm.GridClickEventArgs) Handles ctlNotifyConfirm.OnGridDoubleClick
        Const sPROC As String = "ctlNotifyConfirm_OnGridDoubleClick"
        Dim sNativeMessage As String = String.Empty

        Try
            ' A double-click that the control marks as not valid, for example one that missed a
            ' row, raises nothing.
            If e.bValidClick = True Then
                RaiseEvent OnReplaceChart(e.sSymbol, e.sCountry, e.sExchange, e.nSymbolType, e.nPeriodicity, e.nCompression)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub

    Private Sub ctlNotifyConfirm_OnNotificationAcknowledged(ByVal oNotification As ZenveLor.IOrderNotification) Handles ctlNotifyConfirm.OnNotificationAcknowledged
        Const sPROC As String = "ctlNotifyConfirm_OnNotificationAcknowledged"
        Dim sNativeMessage As String = String.Empty

        Try
            RaiseEvent OnNotificationAcknowledged(oNotification)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub

    ''' <summary>
    ''' The control's OnConfirmOrder event lands here and is passed on as this form's OnSubmitOrder.
    ''' </summary>
    Private Sub ctlNotifyConfirm_OnSubmitOrder(ByVal sOrderNumber As String) Handles ctlNotifyConfirm.OnConfirmOrder
        Const sPROC As String = "ctlNotifyConfirm_OnSubmitOrder"
        Dim sNativeMessage As String = String.Empty

        Try
            RaiseEvent OnSubmitOrder(sOrderNumber)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub

    Private Sub ctlNotifyConfirm_OnDeleteOrderConfirmation(ByVal sOrderNumber As String) Handles ctlNotifyConfirm.OnDeleteOrderConfirmation
        Const sPROC As String = "ctlNotifyConfirm_OnDeleteOrderConfirmation"
        Dim sNativeMessage As String = String.Empty

        Try
            RaiseEvent OnDeleteOrderConfirmation(sOrderNumber)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub


    Private Sub ctlNotifyConfirm_OnDeleteOrderNotification(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal dDate As Date) Handles ctlNotifyConfirm.OnDeleteOrderNotification
        Const sPROC As String = "ctlNotifyConfirm_OnDeleteOrderNotification"
        Dim sNativeMessage As String = String.Empty

        Try
            RaiseEvent OnDeleteOrderNotification(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, True)
        End Try
    End Sub
    ''' <summary>
    ''' The default account goes straight to the control, while the parent handle is only kept until
    ''' Load applies it.
    ''' </summary>
    Public Sub Initialize(ByVal oDefaultAccount As IAccount, ByVal nParentHandle As Integer)
        Const sPROC As String = "Initialize"
        Dim sNativeMessage As String = String.Empty

        Try
            mnParentHandle = nParentHandle

            Me.ctlNotifyConfirm.Initialize(oDefaultAccount)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Terminate runs first, then mbShutdown is set before Close; if the flag were set after Close,
    ''' the Closing handler would cancel and merely hide the form. Closing then terminates the
    ''' control and saves the position once more with a new CIni.
    ''' </summary>
    Public Sub Shutdown()
        Const sPROC As String = "Shutdown"
        Dim sNativeMessage As String = String.Empty

        Try
            Terminate()
            mbShutdown = True
            Me.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Has no error handler of its own, so any exception here surfaces in Shutdown's Try block.
    ''' </summary>
    Private Sub Terminate()
        Dim oIni As New CIni(CDBUtils.BrokerageDBPath, CDBUtils.INITableName)

        Me.ctlNotifyConfirm.Terminate(oIni)
        oIni.SaveFormPosition(Me)

        oIni.Dispose()
        oIni = Nothing
    End Sub

    ''' <summary>
    ''' Each notification in the collection is added one at a time with the same bOpen flag; an
    ''' exception the filter accepts ends the loop, so later notifications are not added.
    ''' </summary>
    Public Sub AddNotifications(ByVal colNotifications As ZenveLor.IOrderNotificationCollection, ByVal bOpen As Boolean)
        Const sPROC As String = "AddNotifications"
        Dim sNativeMessage As String = String.Empty

        Try
            Dim oNotification As ZenveLor.IOrderNotification

            For Each oNotification In colNotifications.Notifications
                Me.ctlNotifyConfirm.AddNotification(oNotification, bOpen)
            Next oNotification
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Orders are kept only when their account is found, that account requires notification
    ''' confirmation, and the bOpen rule below passes.
    ''' </summary>
    Public Sub AddConfirmations(ByVal colOpenOrders As ZenveLor.IOrderCollection, ByVal colAccounts As IAccountCollection, ByVal bOpen As Boolean)
        Const sPROC As String = "AddConfirmations"
        Dim sNativeMessage As String = String.Empty
        Dim oAccount As ZenveLor.IAccount

        Try
            For Each oOrder As ZenveLor.IOrder In colOpenOrders.Orders
                ' Looked up by the order's AccountName; when the lookup yields Nothing the order
                ' is skipped.
                oAccount = colAccounts.Account(oOrder.AccountName)

                If oAccount IsNot Nothing Then
                    'Only add orders those accounts of which are set to require confirmation
                    If oAccount.RequireNotificationConfirmation = True Then
                        'If we running in "real-time" mode only add orders that have not yet been submitted
                        If IIf(bOpen = True, oOrder.Submitted = False, True) Then
                            ' Goes through the public AddConfirmation so each order gets the same
                            ' per-item error handling as a direct caller.
                            Me.AddConfirmation(oOrder, bOpen)
                        End If
                    End If
                End If
            Next oOrder
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, False)
        End Try
    End Sub


    ''' <summary>
    ''' Single-item counterpart of AddNotifications, passing bOpen through unchanged.
    ''' </summary>
    Public Sub AddNotification(ByVal oNotification As ZenveLor.IOrderNotification, ByVal bOpen As Boolean)
        Const sPROC As String = "AddNotification"
        Dim sNativeMessage As String = String.Empty

        Try
            Me.ctlNotifyConfirm.AddNotification(oNotification, bOpen)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, False)
        End Try
    End Sub

    Public Sub AddConfirmation(ByVal oConfirmation As ZenveLor.IOrder, ByVal bOpen As Boolean)
        Const sPROC As String = "AddConfirmation"
        Dim sNativeMessage As String = String.Empty

        Try
            Me.ctlNotifyConfirm.AddConfirmation(oConfirmation, bOpen)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, False)
        End Try
    End Sub

    Public Sub RemoveNotification(ByVal oNotification As ZenveLor.IOrderNotification, ByVal bOpen As Boolean)
        Const sPROC As String = "RemoveNotification"
        Dim sNativeMessage As String = String.Empty

        Try
            Me.ctlNotifyConfirm.RemoveNotification(oNotification, bOpen)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' The parameter is spelled bopen here but has the same role as bOpen elsewhere.
    ''' </summary>
    Public Sub RemoveConfirmation(ByVal oConfirmation As ZenveLor.IOrder, ByVal bopen As Boolean)
        Const sPROC As String = "RemoveConfirmation"
        Dim sNativeMessage As String = String.Empty

        Try
            Me.ctlNotifyConfirm.RemoveConfirmation(oConfirmation, bopen)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Both implemented interfaces report the form's Name as their listener name.
    ''' </summary>
    Private ReadOnly Property IOrderNotificationEventsNotify_Name() As String Implements IOrderNotificationEventsNotify.Name
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' Moves the order from the True side to the False side of the control; the remove runs first
    ''' so the order never sits on both sides at once.
    ''' </summary>
    Private Sub IOrderNotificationEventsNotify_OrderNotificationSubmitted(ByVal aOrder As ZenveLor.IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationSubmitted
        Me.ctlNotifyConfirm.RemoveConfirmation(aOrder, True)
        Me.ctlNotifyConfirm.AddConfirmation(aOrder, False)
    End Sub

    ''' <summary>
    ''' Adds to the True side only; nothing is removed from the False side.
    ''' </summary>
    Private Sub IOrderNotificationEventsNotify_OrderNotificationAcknowledged(ByVal aOrder As ZenveLor.IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationAcknowledged
        Me.ctlNotifyConfirm.AddConfirmation(aOrder, True)
    End Sub
    ''' <summary>
    ''' Touches only the True side, so an entry on the False side for the same order is left in
    ''' place.
    ''' </summary>
    Private Sub IOrderNotificationEventsNotify_OrderNotificationRemoved(ByVal aOrder As ZenveLor.IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationRemoved
        Me.ctlNotifyConfirm.RemoveConfirmation(aOrder, True)
    End Sub
    Private Sub IOrderNotificationEventsNotify_OrderNotificationHistoryAdded(ByVal aOrder As ZenveLor.IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationHistoryAdded
        Me.ctlNotifyConfirm.AddConfirmation(aOrder, False)
    End Sub


    ''' <summary>
    ''' History deletions touch only the False side, mirroring OrderNotificationHistoryAdded.
    ''' </summary>
    Private Sub IOrderNotificationEventsNotify_OrderNotificationHistoryDeleted(ByVal aOrder As ZenveLor.IOrder) Implements IOrderNotificationEventsNotify.OrderNotificationHistoryDeleted
        Me.ctlNotifyConfirm.RemoveConfirmation(aOrder, False)
    End Sub


    ''' <summary>
    ''' Clears every entry for the account's name from both sides of both notifications and
    ''' confirmations: four calls, one per combination.
    ''' </summary>
    Private Sub IAccountEventsNotify_AccountRemoved(ByVal oAccount As ZenveLor.IAccount) Implements IAccountEventsNotify.AccountRemoved
        Me.ctlNotifyConfirm.RemoveNotificationsByAccount(oAccount.AccountName, True)
        Me.ctlNotifyConfirm.RemoveNotificationsByAccount(oAccount.AccountName, False)
        Me.ctlNotifyConfirm.RemoveConfirmationsByAccount(oAccount.AccountName, True)
        Me.ctlNotifyConfirm.RemoveConfirmationsByAccount(oAccount.AccountName, False)
    End Sub

    ''' <summary>
    ''' Adding an account, a change to an account, an equity curve update and an account update all
    ''' leave the control's contents as they are.
    ''' </summary>
    Private Sub IAccountEventsNotify_AccountAdded(ByVal oAccount As ZenveLor.IAccount) Implements IAccountEventsNotify.AccountAdded

    End Sub

    Private Sub IAccountEventsNotify_AccountChanged(ByVal oAccount As ZenveLor.IAccount) Implements IAccountEventsNotify.AccountChanged

    End Sub

    Private Sub IAccountEventsNotify_EquityCurveUpdated(ByVal oAccount As ZenveLor.IAccount) Implements IAccountEventsNotify.EquityCurveUpdated

    End Sub

    ''' <summary>
    ''' Passed straight to the control, which received the first default account in Initialize.
    ''' </summary>
    Private Sub IAccountEventsNotify_AccountDefaultChanged(ByVal oAccount As ZenveLor.IAccount) Implements IAccountEventsNotify.AccountDefaultChanged
        Me.ctlNotifyConfirm.DefaultAccountChanged(oAccount)
    End Sub

    Private Sub IAccountEventsNotify_AccountUpdated(ByVal oAccount As ZenveLor.IAccount) Implements IAccountEventsNotify.AccountUpdated

    End Sub

    Private ReadOnly Property IAccountEventsNotify_Name() As String Implements IAccountEventsNotify.Name
        Get
            Return Me.Name
        End Get
    End Property
End Class
