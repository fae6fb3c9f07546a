' Keeps orders in a dictionary keyed by order number and routes every read and write through one
' reader-writer lock. Many threads can query at once, while adds, replacements, removals and
' clears run one at a time. Queries filter the stored orders, ignoring case, by account, symbol,
' country, exchange or underlyer fields, and copy the matches into new lists before the lock is
' released. OrdersVB6 and GetSymbols build on OrdersBySymbol and OrdersByAccount and hand results
' back through ByRef arrays plus a count. Deriving from MarshalByRefObject lets callers in other
' application domains work on this one instance by reference.
Option Explicit On
Option Strict On

Imports ZenveLor
Imports VelnoMex

Public Class COrderCollection
    Inherits MarshalByRefObject
    Implements IOrderCollection

    ''' <summary>
    ''' Keys use the dictionary's default comparer, so order-number lookups are case-sensitive,
    ''' unlike the StrComp text comparisons the queries use on order fields.
    ''' </summary>
    Private mcolOrders As Dictionary(Of String, IOrder)
    ''' <summary>
    ''' Guards every access to mcolOrders. Its default recursion policy forbids re-entry, so no
    ''' method here may call another locking member while it holds the lock. OrdersVB6 and
    ''' GetSymbols call their helpers with no lock held.
    ''' </summary>
    Private moOrdersLock As System.Threading.ReaderWriterLockSlim

    ''' <summary>
    ''' Both fields must exist before any member runs, because every member takes the lock and
    ''' touches the dictionary without checking for Nothing.
    ''' </summary>
    Public Sub New()
        mcolOrders = New Dictionary(Of String, IOrder)
        moOrdersLock = New System.Threading.ReaderWriterLockSlim()
    End Sub

#Region "IOrderCollection Implementation"

#Region "Public Indexer (C#) - Not available to VB/VBA Clients"
    ''' <summary>
    ''' Gives keyed access for callers that can use an indexer, under the lock that fits each
    ''' direction.
    ''' </summary>
    Public Property Item(ByVal sOrderNumber As String) As ZenveLor.IOrder Implements ZenveLor.IOrderCollection.Order
        Get
            moOrdersLock.EnterReadLock()
            Try
                ' An unknown order number gives Nothing instead of the KeyNotFoundException the
                ' dictionary indexer would raise.
                If mcolOrders.ContainsKey(sOrderNumber) Then
                    Return mcolOrders(sOrderNumber)
                Else
                    Return Nothing
                End If
            Finally
                moOrdersLock.ExitReadLock()
            End Try
        End Get
        Set(ByVal Value As ZenveLor.IOrder)
            moOrdersLock.EnterWriteLock()
            Try
                ' The setter only replaces an order that is already stored. An unknown number is
                ' ignored without error, so new orders must go through AddOrder.
                If mcolOrders.ContainsKey(sOrderNumber) Then
                    mcolOrders(sOrderNumber) = Value
                End If
            Finally
                moOrdersLock.ExitWriteLock()
            End Try
        End Set
    End Property
#End Region

    Public ReadOnly Property Orders() As List(Of IOrder) Implements IOrderCollection.Orders
        Get
            Dim WorkingOrders As List(Of IOrder)

            WorkingOrders = New List(Of IOrder)

            ' The values are copied while the read lock is held. The returned list is a snapshot
            ' that later adds or removals do not change, though it holds the same order objects.
            moOrdersLock.EnterReadLock()
            Try
                If mcolOrders.Count > 0 Then
                    WorkingOrders.AddRange(mcolOrders.Values)
                End If

            Finally
                moOrdersLock.ExitReadLock()
            End Try

            Return WorkingOrders
        End Get
    End Property


    Public Overloads Sub AddOrder(ByVal sOrderNumber As String, ByVal oOrder As IOrder) Implements IOrderCollection.AddOrder
        '*****************************************************************************
        'Objective is to add an order and accompanying Order Id to our collection.
        'If the Order Id is already present, the order is not added
        '*****************************************************************************
        moOrdersLock.EnterWriteLock()
        Try
            ' When a number is already present, the order stored first is kept, and the caller
            ' gets no sign that the new one was dropped.
            If mcolOrders.ContainsKey(sOrderNumber) = False Then
                mcolOrders.Add(sOrderNumber, oOrder)
            End If
        Finally
            moOrdersLock.ExitWriteLock()
        End Try
    End Sub

    Public Sub ClearOrders() Implements IOrderCollection.ClearOrders
        moOrdersLock.EnterWriteLock()
        Try
            mcolOrders.Clear()

        Finally
            moOrdersLock.ExitWriteLock()
        End Try
    End Sub

    Public Function ContainsOrder(ByVal sOrderNumber As String) As Boolean Implements IOrderCollection.ContainsOrder
        moOrdersLock.EnterReadLock()
        Try
            ' The Return runs inside Try, so the Finally still releases the read lock after the
            ' result is taken.
            Return mcolOrders.ContainsKey(sOrderNumber)

        Finally
            moOrdersLock.ExitReadLock()
        End Try
    End Function

    Public Function ContainsOrders(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean Implements IOrderCollection.ContainsOrders
        Dim lstOrders As IEnumerable(Of IOrder) = Nothing
        moOrdersLock.EnterReadLock()
        Try
            ' ToList runs the query while the read lock is held. Without it the deferred query
            ' would enumerate the dictionary after the lock is released, open to concurrent
            ' writes. Text comparison makes "abc" and "ABC" equal on all four string fields, while
            ' the symbol type must match exactly.
            lstOrders = (From IOrder In mcolOrders.Values
                        Where _
                          (StrComp(IOrder.AccountName, sAccountName, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.Symbol, sSymbol, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.Country, sCountry, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.Exchange, sExchange, CompareMethod.Text) = 0) AndAlso _
                          (IOrder.SymbolType = nSymbolType) _
                          Select IOrder).ToList
        Finally
            moOrdersLock.ExitReadLock()
        End Try

        ' ToList never yields Nothing, so in practice only the count decides the result.
        If lstOrders Is Nothing OrElse lstOrders.Count <= 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same rule as ContainsOrders, but it matches the underlyer symbol, country, exchange and
    ''' type, so an order on a derivative is found by its underlying instrument. The account is
    ''' still matched on the order itself.
    ''' </summary>
    Public Function ContainsOrdersByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean Implements IOrderCollection.ContainsOrdersByUnderlyer
        Dim lstOrders As IEnumerable(Of IOrder) = Nothing
        moOrdersLock.EnterReadLock()
        Try
            lstOrders = (From IOrder In mcolOrders.Values
                        Where _
                          (StrComp(IOrder.AccountName, sAccountName, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerSymbol, sSymbol, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerCountry, sCountry, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerExchange, sExchange, CompareMethod.Text) = 0) AndAlso _
                          (IOrder.UnderlyerSymbolType = nSymbolType) _
                          Select IOrder).ToList
        Finally
            moOrdersLock.ExitReadLock()
        End Try

        If lstOrders Is Nothing OrElse lstOrders.Count <= 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns a new list every time, and an empty one when nothing matches, so callers never get
    ''' Nothing.
    ''' </summary>
    Public Function OrdersByAccount(ByVal sAccountName As String) As List(Of IOrder) Implements IOrderCollection.OrdersByAccount
        '*****************************************************************************
        'Objective is to retrieve all orders for the Account specified.
        '   Return as a list
        '*****************************************************************************
        Dim lstResult As IEnumerable(Of IOrder)
        Dim lstReturn As List(Of IOrder)

        lstReturn = New List(Of IOrder)

        moOrdersLock.EnterReadLock()
        Try
            ' Account names are compared ignoring case, so orders stored under "Main" and "MAIN"
            ' are both returned for either spelling.
            lstResult = (From IOrder In mcolOrders.Values
                        Where StrComp(IOrder.AccountName, sAccountName, CompareMethod.Text) = 0 _
                        Select IOrder).ToList

        Finally
            moOrdersLock.ExitReadLock()
        End Try

        If lstResult IsNot Nothing AndAlso lstResult.Count > 0 Then
            lstReturn.AddRange(lstResult)
        End If

        Return lstReturn
    End Function

    ''' <summary>
    ''' If several orders share a token, the first one found is returned. Dictionary enumeration
    ''' order is unspecified, so which one that is cannot be relied on. No match gives Nothing.
    ''' </summary>
    Public Function OrderByToken(ByVal sOrderToken As String) As IOrder Implements IOrderCollection.OrderByToken
        Dim lstResult As IEnumerable(Of IOrder)

        moOrdersLock.EnterReadLock()
        Try
            lstResult = (From IOrder In mcolOrders.Values
                        Where StrComp(IOrder.Token, sOrderToken, CompareMethod.Text) = 0 _
                        Select IOrder).ToList

        Finally
            moOrdersLock.ExitReadLock()
        End Try

        If lstResult IsNot Nothing AndAlso lstResult.Count > 0 Then
            Return lstResult(0)
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Removing an unknown order number does nothing and raises no error.
    ''' </summary>
    Public Sub RemoveOrder(sOrderNumber As String) Implements IOrderCollection.RemoveOrder
        moOrdersLock.EnterWriteLock()
        Try
            If mcolOrders.ContainsKey(sOrderNumber) Then
                mcolOrders.Remove(sOrderNumber)
            End If
        Finally
            moOrdersLock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' All five keys must match, string keys ignoring case. The result is always a new list, empty
    ''' when nothing qualifies.
    ''' </summary>
    Public Function OrdersBySymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As List(Of IOrder) Implements IOrderCollection.OrdersBySymbol
        '*****************************************************************************
        'Objective is to return the orders for the specified symbol and account specific.
        '   Return Orders() collection
        '*****************************************************************************
        Dim lstResult As IEnumerable(Of IOrder)
        Dim lstReturn As List(Of IOrder)

        lstReturn = New List(Of IOrder)

        moOrdersLock.EnterReadLock()
        Try
            lstResult = (From IOrder In mcolOrders.Values
                        Where _
                          (StrComp(IOrder.AccountName, sAccountName, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.Symbol, sSymbol, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.Country, sCountry, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.Exchange, sExchange, CompareMethod.Text) = 0) AndAlso _
                          (IOrder.SymbolType = nSymbolType) _
                          Select IOrder).ToList

        Finally
            moOrdersLock.ExitReadLock()
        End Try

        If lstResult IsNot Nothing AndAlso lstResult.Count > 0 Then
            lstReturn.AddRange(lstResult)
        End If

        Return lstReturn
    End Function

    ''' <summary>
    ''' This overload matches only account, symbol and country. Orders for the same symbol on
    ''' different exchanges or with different symbol types all come back together.
    ''' </summary>
    Public Function OrdersBySymbol(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String) As List(Of IOrder) Implements IOrderCollection.OrdersBySymbol
        '*****************************************************************************
        'Objective is to return the orders for the specified symbol and account specific.
        '   Return Orders() collection
        '*****************************************************************************
        Dim lstResult As IEnumerable(Of IOrder)
        Dim lstReturn As List(Of IOrder)

        lstReturn = New List(Of IOrder)

        moOrdersLock.EnterReadLock()
        Try
            lstResult = (From IOrder In mcolOrders.Values
                        Where _
                          (StrComp(IOrder.AccountName, sAccountName, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.Symbol, sSymbol, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.Country, sCountry, CompareMethod.Text) = 0) _
                          Select IOrder).ToList

        Finally
            moOrdersLock.ExitReadLock()
        End Try

        If lstResult IsNot Nothing AndAlso lstResult.Count > 0 Then
            lstReturn.AddRange(lstResult)
        End If

        Return lstReturn
    End Function

    ''' <summary>
    ''' Picks orders by their underlyer fields, the same way ContainsOrdersByUnderlyer does, but
    ''' returns the matches instead of only testing for them.
    ''' </summary>
    Public Function OrdersByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As List(Of IOrder) Implements IOrderCollection.OrdersByUnderlyer
        '*****************************************************************************
        'Objective is to return the orders for the specified underlyer and account specific.
        '   Return Orders() collection
        '*****************************************************************************
        Dim lstResult As IEnumerable(Of IOrder)
        Dim lstReturn As List(Of IOrder)

        lstReturn = New List(Of IOrder)

        moOrdersLock.EnterReadLock()
        Try
            lstResult = (From IOrder In mcolOrders.Values
                        Where _
                          (StrComp(IOrder.AccountName, sAccountName, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerSymbol, sSymbol, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerCountry, sCountry, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerExchange, sExchange, CompareMethod.Text) = 0) AndAlso _
                          (IOrder.UnderlyerSymbolType = nSymbolType) _
                          Select IOrder).ToList

        Finally
            moOrdersLock.ExitReadLock()
        End Try

        If lstResult IsNot Nothing AndAlso lstResult.Count > 0 Then
            lstReturn.AddRange(lstResult)
        End If

        Return lstReturn
    End Function

    Public Function ExecutedOrdersByUnderlyer(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal dStartDate As Date) As List(Of IOrder) Implements IOrderCollection.ExecutedOrdersByUnderlyer
        Dim lstResult As IEnumerable(Of IOrder)
        Dim lstReturn As List(Of IOrder)

        lstReturn = New List(Of IOrder)

        moOrdersLock.EnterReadLock()
        Try
            ' Besides the underlyer match, an order must have reached the executed event and have
            ' an execution date no earlier than dStartDate. The bound is inclusive, so an order
            ' executed exactly at dStartDate is included.
            lstResult = (From IOrder In mcolOrders.Values
                        Where _
                          (StrComp(IOrder.AccountName, sAccountName, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerSymbol, sSymbol, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerCountry, sCountry, CompareMethod.Text) = 0) AndAlso _
                          (StrComp(IOrder.UnderlyerExchange, sExchange, CompareMethod.Text) = 0) AndAlso _
                          (IOrder.UnderlyerSymbolType = nSymbolType) AndAlso _
                          (IOrder.ExecutionDate >= dStartDate) AndAlso _
                          (IOrder.OrderEvent = ZenveLor.IOrder.enuOrderEvent.enuOrderExecuted) _
                          Select IOrder).ToList

        Finally
            moOrdersLock.ExitReadLock()
        End Try

        If lstResult IsNot Nothing AndAlso lstResult.Count > 0 Then
            lstReturn.AddRange(lstResult)
        End If

        Return lstReturn
    End Function

    ''' <summary>
    ''' Fills a ByRef array for clients that cannot take a generic list. The array is zero-based and
    ''' sized to the match count. For example, three matches give ReDim aoOrders(2), a length of 3,
    ''' and a return of 3.
    ''' </summary>
    Public Function OrdersVB6(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef aoOrders() As IOrder) As Integer Implements IOrderCollection.OrdersVB6
        Dim lstOrders As List(Of IOrder)

        lstOrders = Me.OrdersBySymbol(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
        ' When nothing matches, aoOrders is left as the caller passed it and 0 is returned, so
        ' callers must use the return value, not the array length.
        If lstOrders.Count > 0 Then
            ReDim aoOrders(lstOrders.Count - 1)
            lstOrders.CopyTo(aoOrders)
            Return aoOrders.Length

        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Fills four parallel arrays where the same index describes one symbol. The returned count
    ''' equals their length when at least one symbol is found. With no orders for the account, the
    ''' arrays are left as passed and 0 is returned.
    ''' </summary>
    Public Function GetSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, _
            ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer Implements IOrderCollection.GetSymbols
        '****************************************************************************
        'Objective is to return the distinct symbols of the orders for the account specified.
        '   Return the number of symbols found
        '****************************************************************************
        Dim colSymbols As Specialized.StringCollection
        Dim nSymbolsFound As Integer
        Dim colAccountOrders As List(Of IOrder)

        colSymbols = New Specialized.StringCollection
        ' OrdersByAccount takes and releases the lock itself, and the loop below works on its
        ' snapshot with no lock held.
        colAccountOrders = Me.OrdersByAccount(sAccountName)

        For Each IOrder In colAccountOrders
            ' Orders count as the same symbol only by the Symbol text, compared case-sensitively
            ' by the StringCollection. The first order seen for a symbol supplies its country,
            ' exchange and type. For example, with XYZ orders on two exchanges, only the exchange
            ' of whichever XYZ order comes first is reported.
            If (colSymbols.Contains(IOrder.Symbol) = False) Then
                ' Each new symbol grows all four arrays by one element while keeping their
                ' contents. The arrays stay in step because they are always resized together to
                ' nSymbolsFound + 1.
                ReDim Preserve asSymbols(nSymbolsFound)
                ReDim Preserve asCountries(nSymbolsFound)
                ReDim Preserve asExchanges(nSymbolsFound)
                ReDim Preserve anSymbolTypes(nSymbolsFound)
                asSymbols(nSymbolsFound) = IOrder.Symbol
                asCountries(nSymbolsFound) = IOrder.Country
                asExchanges(nSymbolsFound) = IOrder.Exchange
                anSymbolTypes(nSymbolsFound) = IOrder.SymbolType
                nSymbolsFound = nSymbolsFound + 1
                colSymbols.Add(IOrder.Symbol)
            End If
        Next

        Return nSymbolsFound
    End Function

    Public ReadOnly Property NumOrders() As Integer Implements IOrderCollection.NumOrders
        Get
            moOrdersLock.EnterReadLock()
            Try
                ' The count is read under the lock, but it may already be out of date once
                ' returned if other threads add or remove orders.
                Return mcolOrders.Count

            Finally
                moOrdersLock.ExitReadLock()
            End Try
        End Get
    End Property


#End Region

End Class
