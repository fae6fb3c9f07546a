' Keeps per-broker registries of listener objects for five event families (broker connection,
' account, order, order notification, position) and passes each event to every listener registered
' under that broker. An Advise method creates the broker's inner list on first use. It builds a
' handle from the listener's Name and that family's counter, stores the listener under that
' handle, and returns the handle through ByRef. The matching Unadvise method needs the same broker
' string and handle. Each Notify method copies that broker's listeners and calls the one method
' chosen by the event enum, and UnadviseAll drops one broker from all five registries. Every
' public method runs inside a Try whose Catch applies only when modOTError.FilterNativeException
' accepts the exception; the text placed in sNAT is then appended to the stack trace that gets
' logged.
Option Strict Off
Option Explicit On
Imports ZenveLor

''' <summary>
''' Dispose only sets the five registries to Nothing, so it must be the last call: any Advise,
''' Unadvise or Notify after it dereferences Nothing.
''' </summary>
Public Class CNotificationManager
    Implements IDisposable

#Region "Enum Types"
    ''' <summary>
    ''' NotifyBrokerEvent maps these values to callbacks: the three Quotes values go to the
    ''' QuotesOn* callbacks, and the others go to OnConnect, OnDisconnect and OnLogon.
    ''' </summary>
    Public Enum enuBrokerEvent
        enuConnect
        enuDisconnect
        enuLogon
        enuQuotesConnect
        enuQuotesDisconnect
        enuQuotesLogon
    End Enum

    ''' <summary>
    ''' Values are implicit, counting from 0 in declaration order. NotifyOrderEvent maps
    ''' enuOrderHistoryDeleted to the listener's OrderHistoryRemoved callback, not to a callback
    ''' with the same name.
    ''' </summary>
    Public Enum enuOrderEvent
        enuOrderAcknowledged
        enuOrderSubmitted
        enuOrderExecuting
        enuOrderExecuted
        enuOrderRemoved
        enuOrderHistoryAdded
        enuOrderHistoryDeleted
        enuOrderReplacePlaced
        enuOrderReplaceRejected
    End Enum

    Public Enum enuAccountEvent
        enuAccountAdded
        enuAccountRemoved
        enuAccountUpdated
        enuAccountDefaultChanged
        enuAccountChanged
        enuEquityCurveUpdated
    End Enum

    Public Enum enuPositionEvent
        enuPositionAdded
        enuPositionRemoved
        enuPositionUpdated
        enuPositionUpdatedPL
        enuPositionHistoryAdded
        enuPositionHistoryUpdated
        enuPositionHistoryRemoved
    End Enum

    ''' <summary>
    ''' Reuses member names from enuOrderEvent but has different numbers: enuOrderSubmitted is 1 in
    ''' enuOrderEvent and 4 here, and enuOrderRemoved is 4 there and 1 here. With Option Strict Off,
    ''' passing an enuOrderEvent where this type is expected converts by number, so a submitted
    ''' order event would arrive as enuOrderRemoved.
    ''' </summary>
    Public Enum enuOrderNotificationEvent
        enuOrderAcknowledged
        enuOrderRemoved
        enuOrderHistoryAdded
        enuOrderHistoryDeleted
        enuOrderSubmitted
    End Enum
#End Region

#Region "Members"
    ''' <summary>
    ''' Outer key is the broker string passed by callers, and inner key is the handle returned by
    ''' the Advise method. An inner list stays in place, even when empty, until UnadviseAll removes
    ''' that broker.
    ''' </summary>
    Private mcolBrokerNotify As SortedList(Of String, SortedList(Of String, IBrokerEventsNotify))
    Private mcolAccountNotify As SortedList(Of String, SortedList(Of String, IAccountEventsNotify))
    Private mcolOrderNotify As SortedList(Of String, SortedList(Of String, IOrderEventsNotify))
    Private mcolOrderNotificationNotify As SortedList(Of String, SortedList(Of String, IOrderNotificationEventsNotify))
    Private mcolPositionNotify As SortedList(Of String, SortedList(Of String, IPositionEventsNotify))
    ''' <summary>
    ''' One counter per event family, shared across all brokers. The code only ever increments them,
    ''' so UnadviseAll and Dispose never reset numbering and a later handle never reuses a number
    ''' already issued in that family.
    ''' </summary>
    Private mlBrokerInstance As Long
    Private mlAccountInstance As Long
    Private mlOrderInstance As Long
    Private mlOrderNotificationInstance As Long
    Private mlPositionInstance As Long
#End Region

    ''' <summary>
    ''' All five registries are created here because every other method calls ContainsKey on them
    ''' without checking for Nothing.
    ''' </summary>
    Public Sub New()
        mcolBrokerNotify = New SortedList(Of String, SortedList(Of String, IBrokerEventsNotify))
        mcolAccountNotify = New SortedList(Of String, SortedList(Of String, IAccountEventsNotify))
        mcolOrderNotify = New SortedList(Of String, SortedList(Of String, IOrderEventsNotify))
        mcolOrderNotificationNotify = New SortedList(Of String, SortedList(Of String, IOrderNotificationEventsNotify))
        mcolPositionNotify = New SortedList(Of String, SortedList(Of String, IPositionEventsNotify))
    End Sub

#Region "Dispose"
    ''' <summary>
    ''' Listeners get no callback and are not told they were dropped; the registries are simply
    ''' released.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNAT As String = String.Empty
Try
        mcolBrokerNotify = Nothing
        mcolAccountNotify = Nothing
        mcolOrderNotify = Nothing
        mcolPositionNotify = Nothing
        mcolOrderNotificationNotify = Nothing
        GC.SuppressFinalize(Me)
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub
#End Region

#Region "Unadvise All"
    ''' <summary>
    ''' Removes the broker's whole inner list in each family at once. Handles issued earlier for
    ''' this broker then match nothing, so later Unadvise calls with them do nothing. An unknown
    ''' broker is skipped in each family.
    ''' </summary>
    Public Sub UnadviseAll(ByVal sBroker As String)
        Dim sNAT As String = String.Empty
Try
        If mcolBrokerNotify.ContainsKey(sBroker) Then mcolBrokerNotify.Remove(sBroker)
        If mcolAccountNotify.ContainsKey(sBroker) Then mcolAccountNotify.Remove(sBroker)
        If mcolOrderNotify.ContainsKey(sBroker) Then mcolOrderNotify.Remove(sBroker)
        If mcolPositionNotify.ContainsKey(sBroker) Then mcolPositionNotify.Remove(sBroker)
        If mcolOrderNotificationNotify.ContainsKey(sBroker) Then mcolOrderNotificationNotify.Remove(sBroker)
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub
#End Region

#Region "Broker Events"
    ''' <summary>
    ''' Example: if mlBrokerInstance is 4 and oNotify.Name is "Chart", the counter becomes 5 and
    ''' sHandle becomes "Chart_5". The caller must keep this handle to unadvise later. A Nothing
    ''' oNotify fails at the Name read, after the counter has already been incremented. The same
    ''' listener object may be advised more than once and will then be called once per handle.
    ''' </summary>
    Public Sub AdviseBrokerEvents(ByVal sBroker As String, ByVal oNotify As IBrokerEventsNotify, ByRef sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IBrokerEventsNotify)

        ' Lazily creates the broker's list, so no broker has to be registered ahead of time.
        If Not mcolBrokerNotify.ContainsKey(sBroker) Then
            mcolBrokerNotify.Add(sBroker, New SortedList(Of String, IBrokerEventsNotify))
        End If
        colNotify = mcolBrokerNotify.Item(sBroker)
        ' The counter advances before the handle is built, so each call uses a number even if a
        ' later step throws.
        mlBrokerInstance += 1
        sHandle = oNotify.Name + "_" + CStr(mlBrokerInstance)
        ' sHandle is already set on the caller's side before this Add runs, and Add throws if that
        ' key is already in this broker's list.
        colNotify.Add(sHandle, oNotify)
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' Does nothing for a Nothing handle, an unknown broker or an unknown handle, so calling it
    ''' twice with the same handle is harmless. The broker must be the one given to
    ''' AdviseBrokerEvents, because handles are stored per broker.
    ''' </summary>
    Public Sub UnadviseBrokerEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IBrokerEventsNotify)

        If sHandle Is Nothing Then Exit Sub

        If mcolBrokerNotify.ContainsKey(sBroker) Then
            colNotify = mcolBrokerNotify.Item(sBroker)
            If colNotify.ContainsKey(sHandle) Then colNotify.Remove(sHandle)
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' bSucceeded is passed only for the two logon events and bAutoReconnect only for
    ''' enuDisconnect; the other events ignore them. A broker with no list, or with an empty list,
    ''' gets no calls.
    ''' </summary>
    Public Sub NotifyBrokerEvent(ByVal sBroker As String, ByVal sAccountName As String, ByVal nBrokerEvent As enuBrokerEvent, ByVal bSucceeded As Boolean, ByVal bAutoReconnect As Boolean)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IBrokerEventsNotify)
        Dim lstNotify As List(Of IBrokerEventsNotify)
        Dim oNotify As IBrokerEventsNotify

        If mcolBrokerNotify.ContainsKey(sBroker) Then
            colNotify = mcolBrokerNotify.Item(sBroker)
            ' Copying Values to a List lets a callback advise or unadvise, which changes the
            ' SortedList, without breaking this loop. A listener removed during the loop still
            ' gets this event, because it is already in the copy.
            lstNotify = colNotify.Values.ToList()
            ' Listeners are called in the sorted order of their handle strings, not in the order
            ' they were registered. For example, with the default string comparer "Chart_10" sorts
            ' before "Chart_9" because '1' compares before '9'. An exception thrown by one
            ' listener ends the loop, so the listeners after it miss this event.
            For Each oNotify In lstNotify
                Select Case nBrokerEvent
                    Case enuBrokerEvent.enuConnect
                        oNotify.OnConnect(sAccountName)
                    Case enuBrokerEvent.enuDisconnect
                        oNotify.OnDisconnect(sAccountName, bAutoReconnect)
                    Case enuBrokerEvent.enuLogon
                        oNotify.OnLogon(sAccountName, bSucceeded)
                    Case enuBrokerEvent.enuQuotesConnect
                        oNotify.QuotesOnConnect(sAccountName)
                    Case enuBrokerEvent.enuQuotesDisconnect
                        oNotify.QuotesOnDisconnect(sAccountName)
                    Case enuBrokerEvent.enuQuotesLogon
                        oNotify.QuotesOnLogon(sAccountName, bSucceeded)
                End Select
            Next oNotify
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub
#End Region

#Region "Account Events"
    ''' <summary>
    ''' Same steps as AdviseBrokerEvents but with the counter mlAccountInstance. Account handles are
    ''' numbered separately, so the first account listener gets suffix "_1" even if broker listeners
    ''' already exist.
    ''' </summary>
    Public Sub AdviseAccountEvents(ByVal sBroker As String, ByVal oNotify As IAccountEventsNotify, ByRef sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IAccountEventsNotify)

        If Not mcolAccountNotify.ContainsKey(sBroker) Then
            mcolAccountNotify.Add(sBroker, New SortedList(Of String, IAccountEventsNotify))
        End If
        colNotify = mcolAccountNotify.Item(sBroker)
        mlAccountInstance += 1
        sHandle = oNotify.Name + "_" + CStr(mlAccountInstance)
        colNotify.Add(sHandle, oNotify)
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' Handles come from the account registry only, so a broker-event handle passed here finds
    ''' nothing and nothing is removed.
    ''' </summary>
    Public Sub UnadviseAccountEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IAccountEventsNotify)

        If sHandle Is Nothing Then Exit Sub

        If mcolAccountNotify.ContainsKey(sBroker) Then
            colNotify = mcolAccountNotify.Item(sBroker)
            If colNotify.ContainsKey(sHandle) Then colNotify.Remove(sHandle)
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' The same oAccount object is passed to every listener. An event value with no Case below
    ''' makes the loop run without calling anything.
    ''' </summary>
    Public Sub NotifyAccountEvent(ByVal sBroker As String, ByVal nAccountEvent As enuAccountEvent, ByVal oAccount As IAccount)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IAccountEventsNotify)
        Dim lstNotify As List(Of IAccountEventsNotify)
        Dim oNotify As IAccountEventsNotify

        If mcolAccountNotify.ContainsKey(sBroker) Then
            colNotify = mcolAccountNotify.Item(sBroker)
            ' Iterates a copy of the listeners so that callbacks can unadvise safely, as in
            ' NotifyBrokerEvent.
            lstNotify = colNotify.Values.ToList()
            For Each oNotify In lstNotify
                Select Case nAccountEvent
                    Case enuAccountEvent.enuAccountAdded
                        oNotify.AccountAdded(oAccount)
                    Case enuAccountEvent.enuAccountDefaultChanged
                        oNotify.AccountDefaultChanged(oAccount)
                    Case enuAccountEvent.enuAccountRemoved
                        oNotify.AccountRemoved(oAccount)
                    Case enuAccountEvent.enuAccountUpdated
                        oNotify.AccountUpdated(oAccount)
                    Case enuAccountEvent.enuAccountChanged
                        oNotify.AccountChanged(oAccount)
                    Case enuAccountEvent.enuEquityCurveUpdated
                        oNotify.EquityCurveUpdated(oAccount)
                End Select
            Next
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub
#End Region

#Region "Order Events"
    ''' <summary>
    ''' Same steps as AdviseBrokerEvents with the counter mlOrderInstance. This registry is separate
    ''' from the order-notification registry, so a listener added here receives only the events sent
    ''' through NotifyOrderEvent.
    ''' </summary>
    Public Sub AdviseOrderEvents(ByVal sBroker As String, ByVal oNotify As IOrderEventsNotify, ByRef sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IOrderEventsNotify)

        If Not mcolOrderNotify.ContainsKey(sBroker) Then
            mcolOrderNotify.Add(sBroker, New SortedList(Of String, IOrderEventsNotify))
        End If
        colNotify = mcolOrderNotify.Item(sBroker)
        mlOrderInstance += 1
        sHandle = oNotify.Name + "_" + CStr(mlOrderInstance)
        colNotify.Add(sHandle, oNotify)
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' Looks up only the order registry; a handle from AdviseOrderNotificationEvents is not found
    ''' here even if the names match.
    ''' </summary>
    Public Sub UnadviseOrderEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IOrderEventsNotify)

        If sHandle Is Nothing Then Exit Sub

        If mcolOrderNotify.ContainsKey(sBroker) Then
            colNotify = mcolOrderNotify.Item(sBroker)
            If colNotify.ContainsKey(sHandle) Then colNotify.Remove(sHandle)
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' Each listener receives the same oOrder object, and an exception in one callback stops
    ''' delivery to the listeners that sort after it.
    ''' </summary>
    Public Sub NotifyOrderEvent(ByVal sBroker As String, ByVal nOrderEvent As enuOrderEvent, ByVal oOrder As IOrder)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IOrderEventsNotify)
        Dim lstNotify As List(Of IOrderEventsNotify)
        Dim oNotify As IOrderEventsNotify

        If mcolOrderNotify.ContainsKey(sBroker) Then
            colNotify = mcolOrderNotify.Item(sBroker)
            ' Iterates a copy so that a listener can unadvise itself from inside a callback.
            lstNotify = colNotify.Values.ToList()
            For Each oNotify In lstNotify
                Select Case nOrderEvent
                    Case enuOrderEvent.enuOrderAcknowledged
                        oNotify.OrderAcknowledged(oOrder)
                    Case enuOrderEvent.enuOrderExecuted
                        oNotify.OrderExecuted(oOrder)
                    Case enuOrderEvent.enuOrderExecuting
                        oNotify.OrderExecuting(oOrder)
                    Case enuOrderEvent.enuOrderHistoryAdded
                        oNotify.OrderHistoryAdded(oOrder)
                    Case enuOrderEvent.enuOrderRemoved
                        oNotify.OrderRemoved(oOrder)
                    ' The enum member ends in Deleted, but the callback invoked is
                    ' OrderHistoryRemoved.
                    Case enuOrderEvent.enuOrderHistoryDeleted
                        oNotify.OrderHistoryRemoved(oOrder)
                    Case enuOrderEvent.enuOrderSubmitted
                        oNotify.OrderSubmitted(oOrder)
                    Case enuOrderEvent.enuOrderReplacePlaced
                        oNotify.OrderReplacePlaced(oOrder)
                    Case enuOrderEvent.enuOrderReplaceRejected
                        oNotify.OrderReplaceRejected(oOrder)
                End Select
            Next
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub
#End Region

#Region "Order Notification Events"
    ''' <summary>
    ''' Same steps as AdviseOrderEvents but with its own registry and counter
    ''' mlOrderNotificationInstance. The handle suffixes therefore follow a separate sequence from
    ''' order handles.
    ''' </summary>
    Public Sub AdviseOrderNotificationEvents(ByVal sBroker As String, ByVal oNotify As IOrderNotificationEventsNotify, ByRef sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IOrderNotificationEventsNotify)

        If Not mcolOrderNotificationNotify.ContainsKey(sBroker) Then
            mcolOrderNotificationNotify.Add(sBroker, New SortedList(Of String, IOrderNotificationEventsNotify))
        End If
        colNotify = mcolOrderNotificationNotify.Item(sBroker)
        mlOrderNotificationInstance += 1
        sHandle = oNotify.Name + "_" + CStr(mlOrderNotificationInstance)
        colNotify.Add(sHandle, oNotify)
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' Only removes from the order-notification registry; the order registry is unaffected even for
    ''' the same broker.
    ''' </summary>
    Public Sub UnadviseOrderNotificationEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IOrderNotificationEventsNotify)

        If sHandle Is Nothing Then Exit Sub

        If mcolOrderNotificationNotify.ContainsKey(sBroker) Then
            colNotify = mcolOrderNotificationNotify.Item(sBroker)
            If colNotify.ContainsKey(sHandle) Then colNotify.Remove(sHandle)
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' Takes enuOrderNotificationEvent, which numbers its members differently from enuOrderEvent. A
    ''' caller forwarding an order event has to pick the member by name, not pass the other enum's
    ''' value.
    ''' </summary>
    Public Sub NotifyOrderNotificationEvent(ByVal sBroker As String, ByVal nOrderEvent As enuOrderNotificationEvent, ByVal oOrder As IOrder)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IOrderNotificationEventsNotify)
        Dim lstNotify As List(Of IOrderNotificationEventsNotify)
        Dim oNotify As IOrderNotificationEventsNotify

        If mcolOrderNotificationNotify.ContainsKey(sBroker) Then
            colNotify = mcolOrderNotificationNotify.Item(sBroker)
            ' Iterates a copy so that callbacks may change the registry, as in the other Notify
            ' methods.
            lstNotify = colNotify.Values.ToList()
            For Each oNotify In lstNotify
                Select Case nOrderEvent
                    Case enuOrderNotificationEvent.enuOrderAcknowledged
                        oNotify.OrderNotificationAcknowledged(oOrder)
                    Case enuOrderNotificationEvent.enuOrderRemoved
                        oNotify.OrderNotificationRemoved(oOrder)
                    Case enuOrderNotificationEvent.enuOrderHistoryAdded
                        oNotify.OrderNotificationHistoryAdded(oOrder)
                    Case enuOrderNotificationEvent.enuOrderHistoryDeleted
                        oNotify.OrderNotificationHistoryDeleted(oOrder)
                    Case enuOrderNotificationEvent.enuOrderSubmitted
                        oNotify.OrderNotificationSubmitted(oOrder)
                End Select
            Next
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub
#End Region

#Region "Position Events"
    ''' <summary>
    ''' Same steps as the other Advise methods with the counter mlPositionInstance. For example, a
    ''' third position listener named "Grid" gets "Grid_3" however many listeners exist in other
    ''' families.
    ''' </summary>
    Public Sub AdvisePositionEvents(ByVal sBroker As String, ByVal oNotify As IPositionEventsNotify, ByRef sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IPositionEventsNotify)

        If Not mcolPositionNotify.ContainsKey(sBroker) Then
            mcolPositionNotify.Add(sBroker, New SortedList(Of String, IPositionEventsNotify))
        End If
        colNotify = mcolPositionNotify.Item(sBroker)
        mlPositionInstance += 1
        sHandle = oNotify.Name + "_" + CStr(mlPositionInstance)
        colNotify.Add(sHandle, oNotify)
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' Ignores a Nothing handle and unknown broker or handle values, so it is safe to call from
    ''' cleanup code that may run more than once.
    ''' </summary>
    Public Sub UnadvisePositionEvents(ByVal sBroker As String, ByVal sHandle As String)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IPositionEventsNotify)

        If sHandle Is Nothing Then Exit Sub

        If mcolPositionNotify.ContainsKey(sBroker) Then
            colNotify = mcolPositionNotify.Item(sBroker)
            If colNotify.ContainsKey(sHandle) Then colNotify.Remove(sHandle)
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub

    ''' <summary>
    ''' enuPositionUpdatedPL goes to its own PositionUpdatedPL callback, separate from
    ''' PositionUpdated, so a listener gets only the callback for the value passed.
    ''' </summary>
    Public Sub NotifyPositionEvent(ByVal sBroker As String, ByVal nPositionEvent As enuPositionEvent, ByVal oPosition As IPosition)
        Dim sNAT As String = String.Empty
Try
        Dim colNotify As SortedList(Of String, IPositionEventsNotify)
        Dim lstNotify As List(Of IPositionEventsNotify)
        Dim oNotify As IPositionEventsNotify

        If mcolPositionNotify.ContainsKey(sBroker) Then
            colNotify = mcolPositionNotify.Item(sBroker)
            ' Iterates a copy so that listeners can unadvise during delivery without breaking the
            ' enumeration.
            lstNotify = colNotify.Values.ToList()
            For Each oNotify In lstNotify
                Select Case nPositionEvent
                    Case enuPositionEvent.enuPositionAdded
                        oNotify.PositionAdded(oPosition)
                    Case enuPositionEvent.enuPositionHistoryAdded
                        oNotify.PositionHistoryAdded(oPosition)
                    Case enuPositionEvent.enuPositionHistoryRemoved
                        oNotify.PositionHistoryRemoved(oPosition)
                    Case enuPositionEvent.enuPositionHistoryUpdated
                        oNotify.PositionHistoryUpdated(oPosition)
                    Case enuPositionEvent.enuPositionRemoved
                        oNotify.PositionRemoved(oPosition)
                    Case enuPositionEvent.enuPositionUpdated
                        oNotify.PositionUpdated(oPosition)
                    Case enuPositionEvent.enuPositionUpdatedPL
                        oNotify.PositionUpdatedPL(oPosition)
                End Select
            Next
        End If
Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNAT)
    modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNAT, False)
End Try
    End Sub
#End Region


End Class
