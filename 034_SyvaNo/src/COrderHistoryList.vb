' Keeps an in-memory list of orders that several threads may read and change at once, guarded by
' one reader-writer lock. Writers take the write lock, readers take the read lock, and each lock
' is released in a Finally block. Members are private and reachable only through
' IOrderHistoryList, and inheriting MarshalByRefObject lets the list be used by reference across
' application domains. Methods that hand out several orders return new lists, so callers can
' enumerate them without holding the lock.
Option Strict On
Option Explicit On
Imports System.Threading
Imports ZenveLor
Imports VelnoMex


''' <summary>
''' Keeps track of orders in a histroical list.  
''' </summary>
''' <remarks></remarks>
Public Class COrderHistoryList : Inherits MarshalByRefObject : Implements IOrderHistoryList

    ''' <summary>
    ''' Keeps insertion order and allows duplicates; every access goes through moOrdersLock.
    ''' </summary>
    Private mlistOrders As List(Of IOrder) 'list of historicalOrders

    'Used to provide multi-threaded access to the list of orders.
    Private moOrdersLock As ReaderWriterLockSlim

    Public Sub New()
        mlistOrders = New List(Of IOrder)
        ' A default ReaderWriterLockSlim does not allow recursion, which is why ValidIndex takes
        ' no lock of its own and is called only while a lock is held.
        moOrdersLock = New ReaderWriterLockSlim()
    End Sub

#Region "IOrderHistoryList Implementation"

#Region "Modifiers"
    Private Sub ClearOrders() Implements IOrderHistoryList.ClearOrders
        moOrdersLock.EnterWriteLock()
        Try
            mlistOrders.Clear()
        Finally
            moOrdersLock.ExitWriteLock()
        End Try
    End Sub

    Private Function AddOrder(ByVal oHistOrder As IOrder) As Integer Implements IOrderHistoryList.AddOrder
        moOrdersLock.EnterWriteLock()
        Try
            mlistOrders.Add(oHistOrder)
            ' Read inside the write lock, so it is the index of the order just added: with 3
            ' orders already present, it returns 3.
            AddOrder = mlistOrders.Count - 1
        Finally
            moOrdersLock.ExitWriteLock()
        End Try

    End Function

    Private Sub RemoveOrderAt(ByVal nIndex As Integer) Implements IOrderHistoryList.RemoveOrderAt
        moOrdersLock.EnterWriteLock()
        Try
            ' An out-of-range index is ignored instead of raising.
            If ValidIndex(nIndex) Then
                mlistOrders.RemoveAt(nIndex)
            End If
        Finally
            moOrdersLock.ExitWriteLock()
        End Try
    End Sub

    Private Sub RemoveOrder(ByVal oHistOrder As IOrder) Implements IOrderHistoryList.RemoveOrder
        moOrdersLock.EnterWriteLock()
        Try
            ' Removes only the first equal entry; an order that is not in the list is ignored.
            mlistOrders.Remove(oHistOrder)
        Finally
            moOrdersLock.ExitWriteLock()
        End Try
    End Sub
#End Region

#Region "Accessors"
    Private Function IndexOfOrder(ByVal oOrderHist As IOrder) As Integer Implements IOrderHistoryList.IndexOfOrder
        'Find out if an order is listed in this collection.
        moOrdersLock.EnterReadLock()
        Try
            ' An empty list yields -1, the same value IndexOf gives when the order is absent.
            If (mlistOrders.Count > 0) Then
                IndexOfOrder = mlistOrders.IndexOf(oOrderHist)
            Else
                IndexOfOrder = -1
            End If
        Finally
            moOrdersLock.ExitReadLock()
        End Try
    End Function

    Private Function GetOrderByNumber(ByVal sOrderNumber As String) As IOrder Implements IOrderHistoryList.GetOrderByNumber
        ' A null or empty number returns Nothing without taking the lock; matching ignores case,
        ' and the first hit in list order wins.
        If sOrderNumber Is Nothing OrElse sOrderNumber.Length <= 0 Then Return Nothing

        moOrdersLock.EnterReadLock()
        Try
            For Each oOrder As IOrder In mlistOrders
                If StrComp(oOrder.OrderNumber, sOrderNumber, CompareMethod.Text) = 0 Then
                    ' Returning inside Try still runs the Finally block, so the read lock is
                    ' released.
                    Return oOrder
                End If
            Next
        Finally
            moOrdersLock.ExitReadLock()
        End Try

        Return Nothing
    End Function

    Private Function OrdersByAccount(ByVal sAccountName As String) As List(Of IOrder) Implements IOrderHistoryList.OrdersByAccount
        'Return a list of all orders for a given account.
        Dim ret As New List(Of IOrder)
        Dim oENumHistOrders As IEnumerable(Of IOrder)
        'Find the orders for this account:

        moOrdersLock.EnterReadLock()
        Try
            ' ToList runs the case-insensitive account match while the read lock is held; without
            ' it, the query would run lazily after the lock is released.
            oENumHistOrders = (From IOrder As IOrder In mlistOrders Where StrComp(IOrder.AccountName, sAccountName, CompareMethod.Text) = 0 Select IOrder).ToList()
        Finally
            moOrdersLock.ExitReadLock()
        End Try

        If (oENumHistOrders IsNot Nothing) AndAlso (oENumHistOrders.Count > 0) Then
            ret.AddRange(oENumHistOrders)
        End If

        Return ret
    End Function

    Private ReadOnly Property NumOrders() As Integer Implements IOrderHistoryList.NumOrders
        Get
            'Return the number of orders in this collection.
            moOrdersLock.EnterReadLock()
            Try
                Return mlistOrders.Count
            Finally
                moOrdersLock.ExitReadLock()
            End Try

        End Get
    End Property

    ''' <summary>
    ''' An invalid index gives Nothing on read, and on write the value is dropped.
    ''' </summary>
    Private Property OrderAtIndex(ByVal nIndex As Integer) As IOrder Implements IOrderHistoryList.Order
        Get
            moOrdersLock.EnterReadLock()
            Try
                If ValidIndex(nIndex) Then
                    Return mlistOrders(nIndex)
                End If

                Return Nothing
            Finally
                moOrdersLock.ExitReadLock()
            End Try
        End Get
        Set(ByVal Value As IOrder)
            'Set the order at the index provided, only if the index is valid.
            moOrdersLock.EnterWriteLock()
            Try
                If ValidIndex(nIndex) Then
                    mlistOrders.Item(nIndex) = Value
                End If
            Finally
                moOrdersLock.ExitWriteLock()
            End Try

        End Set
    End Property
    Private ReadOnly Property Orders() As List(Of IOrder) Implements IOrderHistoryList.Orders
        Get
            Dim ret As New List(Of IOrder)

            moOrdersLock.EnterReadLock()
            Try
                ' A snapshot copy: later adds or removals don't show in it, though it holds the
                ' same order objects as the list.
                ret.AddRange(mlistOrders)
            Finally
                moOrdersLock.ExitReadLock()
            End Try

            Return ret
        End Get
    End Property
#End Region

#End Region

#Region "Helper functions"
    Private Function ValidIndex(ByVal nIndex As Integer) As Boolean
        ' Checks against the current Count, so callers must hold a lock for the result to stay
        ' true during their access.
        ValidIndex = ((nIndex >= 0) And (nIndex < mlistOrders.Count))
    End Function
#End Region

End Class
