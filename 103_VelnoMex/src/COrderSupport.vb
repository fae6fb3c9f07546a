' Holds one broker's capability table and answers queries about it through IOrderSupport, whose
' members are all implemented privately. Accounts and their figures live in a name list plus five
' name-keyed SortedLists. The Add and Remove methods change all six together, and the Get and Is
' methods read them by name or by list position. Order capabilities are grouped per symbol type in
' COrderSupportInfo objects. Each object keys actions, routes, time-in-force values and a
' time-trigger flag by order type. A separate list holds easy-to-borrow stock symbols.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports System.Collections.Generic

Public Class COrderSupport
    Implements IOrderSupport

    ''' <summary>
    ''' OrderTypes holds the order types in the order they were added, which drives the index-based
    ''' getters. Each dictionary holds one entry per listed type, and AddOrderTypeSupport and
    ''' RemoveOrderTypeSupport change all five together.
    ''' </summary>
    Private Class COrderSupportInfo
        Public OrderTypes As New List(Of IOrder.enuOrderType)
        Public OrderActions As New Dictionary(Of IOrder.enuOrderType, IOrder.enuOrderAction())()
        Public OrderRoutes As New Dictionary(Of IOrder.enuOrderType, String())()
        Public OrderTIFs As New Dictionary(Of IOrder.enuOrderType, IOrder.enuTimeInForce())()
        Public OrderTimeTrigger As New Dictionary(Of IOrder.enuOrderType, Boolean)()
    End Class

    ''' <summary>
    ''' An empty list means no restriction, so IsEasyToBorrow treats every stock as borrowable.
    ''' Entries are not de-duplicated.
    ''' </summary>
    Private mlistStocksEasyToBorrow As List(Of String)
    ''' <summary>
    ''' This list is both the membership test and the index order for accounts. The SortedLists
    ''' below hold the figures keyed by the same names.
    ''' </summary>
    Private mlistAccounts As List(Of String)
    Private mcolMargin As SortedList(Of String, Double)
    Private mcolEquity As SortedList(Of String, Double)
    Private mcolBuyingPower As SortedList(Of String, Double)
    Private mcolAllocation As SortedList(Of String, Double)
    Private mcolStartingBalance As SortedList(Of String, Double)

    ''' <summary>
    ''' A symbol type has an entry only while it has at least one order type. Adding creates the
    ''' entry together with its first type, and removing the last type deletes the entry.
    ''' </summary>
    Private mcolOrderSupportInfo As Dictionary(Of enuSymbolType, COrderSupportInfo)

    Private msBroker As String
    Private msDefaultRoute As String
    Private mbAllorNone As Boolean
    Private mbPaperBased As Boolean
    Private mfMaxLeverage As Single

    ''' <summary>
    ''' All collections start empty so every query works before any setup. Broker, DefaultRoute and
    ''' the flags keep their defaults until set.
    ''' </summary>
    Public Sub New()
        mlistStocksEasyToBorrow = New List(Of String)
        mlistAccounts = New List(Of String)
        mcolMargin = New SortedList(Of String, Double)
        mcolEquity = New SortedList(Of String, Double)
        mcolBuyingPower = New SortedList(Of String, Double)
        mcolAllocation = New SortedList(Of String, Double)
        mcolStartingBalance = New SortedList(Of String, Double)
        mcolOrderSupportInfo = New Dictionary(Of enuSymbolType, COrderSupportInfo)
    End Sub

    Public Sub New(ByVal sBroker As String)
        ' Chains to the parameterless constructor so the collections exist before the broker name
        ' is stored.
        Me.New()
        msBroker = sBroker
    End Sub

    Private Sub AddAccountSupport(ByVal sAccountName As String, ByVal dMargin As Double, ByVal dCurrentEquity As Double, ByVal dCurrentBuyingPower As Double, ByVal dStartingBalance As Double, ByVal dAllocated As Double) Implements IOrderSupport.AddAccountSupport
        ' A name that is already present is ignored entirely, so the first figures stay. Changing
        ' figures means calling RemoveAccountSupport and then adding again.
        If Not mlistAccounts.Contains(sAccountName) Then
            mlistAccounts.Add(sAccountName)
            mcolMargin.Add(sAccountName, dMargin)
            mcolEquity.Add(sAccountName, dCurrentEquity)
            mcolBuyingPower.Add(sAccountName, dCurrentBuyingPower)
            mcolStartingBalance.Add(sAccountName, dStartingBalance)
            mcolAllocation.Add(sAccountName, dAllocated)
        End If
    End Sub

    Private Sub AddToEasyToBorrowList(ByVal listSymbols As List(Of String), ByVal nSymbolType As enuSymbolType) Implements IOrderSupport.AddToEasyToBorrowList

        ' Only stock symbols are recorded; other symbol types are silently ignored.
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeStock
                With mlistStocksEasyToBorrow
                    .AddRange(listSymbols)
                End With
            Case Else
        End Select

    End Sub

    Private Sub RemoveAccountSupport(ByVal sAccountName As String) Implements IOrderSupport.RemoveAccountSupport
        ' Remove on List and SortedList does nothing for an absent key, so removing an unknown
        ' account has no effect.
        mlistAccounts.Remove(sAccountName)
        mcolMargin.Remove(sAccountName)
        mcolEquity.Remove(sAccountName)
        mcolBuyingPower.Remove(sAccountName)
        mcolStartingBalance.Remove(sAccountName)
        mcolAllocation.Remove(sAccountName)
    End Sub

    Private Function GetAccountName(ByVal nIndex As Integer) As String Implements IOrderSupport.GetAccountName
        ' The index follows the order accounts were added; an index outside 0 to Count - 1 throws
        ' from the list.
        Return mlistAccounts(nIndex)
    End Function

    Private Function GetAccountNames(ByRef asAccountNames() As String) As Integer Implements IOrderSupport.GetAccountNames
        ' With no accounts, the array is left as the caller passed it and the function returns its
        ' default 0.
        If mlistAccounts.Count > 0 Then
            ' Sizes the caller's array to exactly Count elements (upper bound Count - 1) before
            ' copying the names in.
            ReDim asAccountNames(mlistAccounts.Count - 1)
            mlistAccounts.CopyTo(asAccountNames)
            Return mlistAccounts.Count
        End If
    End Function

    Private Sub GetAccountSupport(ByVal sAccountName As String, ByRef dMargin As Double, ByRef dCurrentEquity As Double, ByRef dCurrentBuyingPower As Double, ByRef dStartingBalance As Double, ByRef dAllocated As Double) Implements IOrderSupport.GetAccountSupport
        ' For an unknown account, every ByRef output keeps the value the caller passed in, so
        ' callers should check IsAccountSupported rather than read the outputs.
        If mlistAccounts.Contains(sAccountName) Then
            dMargin = mcolMargin.Item(sAccountName)
            dCurrentEquity = mcolEquity.Item(sAccountName)
            dCurrentBuyingPower = mcolBuyingPower.Item(sAccountName)
            dStartingBalance = mcolStartingBalance.Item(sAccountName)
            dAllocated = mcolAllocation.Item(sAccountName)
        End If
    End Sub

    Private Sub GetAccountSupportByIndex(ByVal nIndex As Integer, ByRef dMargin As Double, ByRef dCurrentEquity As Double, ByRef dCurrentBuyingPower As Double, ByRef dStartingBalance As Double, ByRef dAllocated As Double) Implements IOrderSupport.GetAccountSupportByIndex
        Dim sKey As String

        ' An index above Count - 1 leaves the outputs unchanged. Otherwise the name at that
        ' position is the key into all five SortedLists.
        If mlistAccounts.Count - 1 >= nIndex Then
            sKey = mlistAccounts(nIndex)
            dMargin = mcolMargin.Item(sKey)
            dCurrentEquity = mcolEquity.Item(sKey)
            dCurrentBuyingPower = mcolBuyingPower.Item(sKey)
            dStartingBalance = mcolStartingBalance.Item(sKey)
            dAllocated = mcolAllocation.Item(sKey)
        End If

    End Sub

    Private Function IsAccountSupported(ByVal sAccountName As String) As Boolean Implements IOrderSupport.IsAccountSupported
        Return mlistAccounts.Contains(sAccountName)
    End Function

    Private Function IsEasyToBorrow(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IOrderSupport.IsEasyToBorrow

        ' Example: with an empty list, any stock returns True. With a list holding only "A", "A"
        ' returns True and "B" returns False. Matching uses List.Contains, which is case-sensitive
        ' for strings. Non-stock symbol types always return False.
        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeStock
                If mlistStocksEasyToBorrow.Count <> 0 AndAlso _
                        Not mlistStocksEasyToBorrow.Contains(sSymbol) Then
                    Return False
                Else
                    Return True
                End If
            Case Else
                Return False
        End Select

    End Function

    Private Sub AddOrderTypeSupport(ByVal nSymbolType As enuSymbolType, ByVal nOrderType As IOrder.enuOrderType, ByVal anOrderActions() As IOrder.enuOrderAction, ByVal asOrderRoutes() As String, ByVal anOrderTIFs() As IOrder.enuTimeInForce, Optional ByVal bAllowTimeTrigger As Boolean = False) Implements IOrderSupport.AddOrderTypeSupport
        Dim oSupport As COrderSupportInfo
        ' Reuses the symbol type's entry or creates and registers a new one, so the first order
        ' type added for a symbol type also creates that type's entry.
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            oSupport = mcolOrderSupportInfo(nSymbolType)
        Else
            oSupport = New COrderSupportInfo()
            mcolOrderSupportInfo.Add(nSymbolType, oSupport)
        End If

        ' A repeated order type is ignored and the first arrays and flag stay. The arrays are
        ' stored by reference, so later changes the caller makes to them show up in queries.
        If Not oSupport.OrderTypes.Contains(nOrderType) Then
            oSupport.OrderTypes.Add(nOrderType)
            oSupport.OrderActions.Add(nOrderType, anOrderActions)
            oSupport.OrderRoutes.Add(nOrderType, asOrderRoutes)
            oSupport.OrderTIFs.Add(nOrderType, anOrderTIFs)
            oSupport.OrderTimeTrigger.Add(nOrderType, bAllowTimeTrigger)
        End If

    End Sub

    Private Sub RemoveOrderTypeSupport(ByVal nSymbolType As enuSymbolType, ByVal nOrderType As IOrder.enuOrderType) Implements IOrderSupport.RemoveOrderTypeSupport
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            ' Clears the order type from the list and from all four dictionaries together, keeping
            ' them in step.
            If oSupport.OrderTypes.Contains(nOrderType) Then
                oSupport.OrderTypes.Remove(nOrderType)
                oSupport.OrderActions.Remove(nOrderType)
                oSupport.OrderRoutes.Remove(nOrderType)
                oSupport.OrderTIFs.Remove(nOrderType)
                oSupport.OrderTimeTrigger.Remove(nOrderType)
            End If

            ' Drops the symbol type once its last order type is gone, so SymbolTypeSupported and
            ' the other queries then treat it as unsupported.
            If oSupport.OrderTypes.Count <= 0 Then
                mcolOrderSupportInfo.Remove(nSymbolType)
            End If
        End If
    End Sub

    Private Function IsOrderTypeSupported(ByVal nSymbolType As enuSymbolType, ByVal nOrderType As IOrder.enuOrderType) As Boolean Implements IOrderSupport.IsOrderTypeSupported
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            Return oSupport.OrderTypes.Contains(nOrderType)
        End If

        Return False
    End Function

    Private Function IsOrderActionSupported(ByVal nSymbolType As enuSymbolType, ByVal nOrderType As IOrder.enuOrderType, ByVal nOrderAction As IOrder.enuOrderAction) As Boolean Implements IOrderSupport.IsOrderActionSupported
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            If oSupport.OrderTypes.Contains(nOrderType) Then
                ' Array.IndexOf scans the stored array linearly and returns -1 when the action is
                ' absent.
                Dim anOrderActions As IOrder.enuOrderAction() = oSupport.OrderActions.Item(nOrderType)
                Return Array.IndexOf(anOrderActions, nOrderAction) >= 0
            End If
        End If
        Return False
    End Function

    Private Function IsOrderRouteSupported(ByVal nSymbolType As enuSymbolType, ByVal nOrderType As IOrder.enuOrderType, ByVal sOrderRoute As String) As Boolean Implements IOrderSupport.IsOrderRouteSupported
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            If oSupport.OrderTypes.Contains(nOrderType) Then
                Dim asOrderRoutes As String() = oSupport.OrderRoutes.Item(nOrderType)
                ' Route names are matched exactly and case-sensitively by String equality.
                Return Array.IndexOf(asOrderRoutes, sOrderRoute) >= 0
            End If
        End If
        Return False
    End Function

    Private Function IsOrderTIFSupported(ByVal nSymbolType As enuSymbolType, ByVal nOrderType As IOrder.enuOrderType, ByVal nOrderTIF As IOrder.enuTimeInForce) As Boolean Implements IOrderSupport.IsOrderTIFSupported
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            If oSupport.OrderTypes.Contains(nOrderType) Then
                Dim anOrderTIFs As IOrder.enuTimeInForce() = oSupport.OrderTIFs.Item(nOrderType)
                Return Array.IndexOf(anOrderTIFs, nOrderTIF) >= 0
            End If
        End If
        Return False
    End Function

    Private Function IsTimeTriggerSupported(ByVal nSymbolType As enuSymbolType, ByVal nOrderType As IOrder.enuOrderType) As Boolean Implements IOrderSupport.IsTimeTriggerSupported
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            If oSupport.OrderTypes.Contains(nOrderType) Then
                ' Returns the flag given to AddOrderTypeSupport; a type added without it reports
                ' False through the optional parameter's default.
                Return oSupport.OrderTimeTrigger.Item(nOrderType)
            End If
        End If

        Return False
    End Function

    Private Function IsOptionTypeCondition(ByVal nSymbolType As enuSymbolType, ByVal oCondition As ITradeCondition) As Boolean Implements IOrderSupport.IsOptionTypeCondition
        ' Only option symbols are restricted. Other symbol types, conditions without a Stop, and
        ' indicator-type conditions all pass.
        If nSymbolType <> enuSymbolType.enuSymbolTypeOption Then Return True
        If oCondition.Stop Is Nothing Then Return True
        If oCondition.VirtualType = ITradeCondition.enuVirtualType.enuIndicator Then Return True

        ' Remaining option stops pass only if StopInfo.sName matches one of the listed names.
        ' CompareMethod.Text makes the match case-insensitive, so "n-bar" matches "N-Bar".
        If StrComp(oCondition.StopInfo.sName, "Position Fixed Loss Stop", CompareMethod.Text) = 0 Then Return True
        If StrComp(oCondition.StopInfo.sName, "Position Fixed Profit Stop", CompareMethod.Text) = 0 Then Return True

        If StrComp(oCondition.StopInfo.sName, "Simple Position Trailing Profit Stop", CompareMethod.Text) = 0 Then Return True
        If StrComp(oCondition.StopInfo.sName, "Position Trailing Profit Stop", CompareMethod.Text) = 0 Then Return True
        If StrComp(oCondition.StopInfo.sName, "Position Expiration Exit", CompareMethod.Text) = 0 Then Return True

        If StrComp(oCondition.StopInfo.sName, "Above Price Stop", CompareMethod.Text) = 0 Then Return True
        If StrComp(oCondition.StopInfo.sName, "Below Price Stop", CompareMethod.Text) = 0 Then Return True
        If StrComp(oCondition.StopInfo.sName, "Up Trailing Stop", CompareMethod.Text) = 0 Then Return True
        If StrComp(oCondition.StopInfo.sName, "Down Trailing Stop", CompareMethod.Text) = 0 Then Return True
        If StrComp(oCondition.StopInfo.sName, "N-Bar", CompareMethod.Text) = 0 Then Return True
        If StrComp(oCondition.StopInfo.sName, "Trade Session Boundary Stop", CompareMethod.Text) = 0 Then Return True

        ' Any other stop name on an option symbol is rejected.
        Return False

    End Function

    Private Function GetOrderType(ByVal nSymbolType As enuSymbolType, ByVal nIndex As Integer) As IOrder.enuOrderType Implements IOrderSupport.GetOrderType
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            ' The index follows the add order of order types; an index out of range throws from
            ' the list.
            Return oSupport.OrderTypes(nIndex)
        End If
        ' An unknown symbol type returns the enum value 0, which looks the same as a real order
        ' type whose value is 0.
        Return CType(0, IOrder.enuOrderType)
    End Function

    Private Function GetOrderTypes(ByVal nSymbolType As enuSymbolType, ByRef anOrderTypes() As IOrder.enuOrderType) As Integer Implements IOrderSupport.GetOrderTypes
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            ' ToArray gives a new array, so the caller cannot change the stored list through it.
            anOrderTypes = oSupport.OrderTypes.ToArray()
            Return oSupport.OrderTypes.Count
        End If
        ' -1 marks an unknown symbol type, distinct from a count; anOrderTypes is then left as
        ' passed in.
        Return -1
    End Function

    Private Sub GetOrderTypeSupport(ByVal nSymbolType As enuSymbolType, ByVal nOrderType As IOrder.enuOrderType, ByRef anOrderActions() As IOrder.enuOrderAction, ByRef asOrderRoutes() As String, ByRef anOrderTIFs() As IOrder.enuTimeInForce, ByRef bAllowTimeTrigger As Boolean) Implements IOrderSupport.GetOrderTypeSupport
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            ' If either the symbol type or the order type is unknown, all ByRef outputs keep the
            ' caller's values.
            If oSupport.OrderTypes.Contains(nOrderType) Then
                anOrderActions = oSupport.OrderActions(nOrderType)
                asOrderRoutes = oSupport.OrderRoutes(nOrderType)
                anOrderTIFs = oSupport.OrderTIFs(nOrderType)
                bAllowTimeTrigger = oSupport.OrderTimeTrigger(nOrderType)
            End If
        End If
    End Sub

    Private Sub GetOrderTypeSupportByIndex(ByVal nSymbolType As enuSymbolType, ByVal nIndex As Integer, ByRef anOrderActions() As IOrder.enuOrderAction, ByRef asOrderRoutes() As String, ByRef anOrderTIFs() As IOrder.enuTimeInForce, ByRef bAllowTimeTrigger As Boolean) Implements IOrderSupport.GetOrderTypeSupportByIndex
        If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
            Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
            Dim nOrderType As IOrder.enuOrderType

            ' The index is not range-checked, so a bad index throws here. A known symbol type
            ' always has at least one order type, so index 0 is always valid for it.
            nOrderType = oSupport.OrderTypes(nIndex)
            anOrderActions = oSupport.OrderActions(nOrderType)
            asOrderRoutes = oSupport.OrderRoutes(nOrderType)
            anOrderTIFs = oSupport.OrderTIFs(nOrderType)
            bAllowTimeTrigger = oSupport.OrderTimeTrigger(nOrderType)
        End If
    End Sub

    Private Function SymbolTypeSupported(ByVal nSymbolType As enuSymbolType) As Boolean Implements IOrderSupport.SymbolTypeSupported
        ' True exactly while at least one order type is registered for the symbol type, because
        ' RemoveOrderTypeSupport drops empty entries.
        Return mcolOrderSupportInfo.ContainsKey(nSymbolType)
    End Function

    Private ReadOnly Property NumSupportedAccounts() As Integer Implements IOrderSupport.NumSupportedAccounts
        Get
            Return mlistAccounts.Count
        End Get
    End Property

    Private ReadOnly Property NumSupportedOrderTypes(ByVal nSymbolType As enuSymbolType) As Integer Implements IOrderSupport.NumSupportedOrderTypes
        Get
            If mcolOrderSupportInfo.ContainsKey(nSymbolType) Then
                Dim oSupport As COrderSupportInfo = mcolOrderSupportInfo(nSymbolType)
                Return oSupport.OrderTypes.Count
            End If
            ' -1 means the symbol type is unknown, matching GetOrderTypes; a known symbol type
            ' always reports at least 1.
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Broker, DefaultRoute, PaperBased, AllorNone and MaxLeverage are plain stored values; no
    ''' method in this class reads them or checks what is assigned.
    ''' </summary>
    Private Property Broker() As String Implements IOrderSupport.Broker
        Get
            Return msBroker
        End Get
        Set(ByVal Value As String)
            msBroker = Value
        End Set
    End Property

    Private Property DefaultRoute() As String Implements IOrderSupport.DefaultRoute
        Get
            Return msDefaultRoute
        End Get
        Set(ByVal Value As String)
            msDefaultRoute = Value
        End Set
    End Property

    Private Property PaperBased() As Boolean Implements IOrderSupport.PaperBased
        Get
            Return mbPaperBased
        End Get
        Set(ByVal Value As Boolean)
            mbPaperBased = Value
        End Set
    End Property

    Private Property AllorNone() As Boolean Implements IOrderSupport.AllorNone
        Get
            Return mbAllorNone
        End Get
        Set(ByVal Value As Boolean)
            mbAllorNone = Value
        End Set
    End Property

    Private Property MaxLeverage() As Single Implements IOrderSupport.MaxLeverage
        Get
            Return mfMaxLeverage
        End Get
        Set(ByVal Value As Single)
            mfMaxLeverage = Value
        End Set
    End Property

End Class
