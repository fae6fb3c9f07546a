' Holds subscriptions, each built from one entitlement string plus a market date and a
' last-updated time, and keeps them in a name-keyed sorted collection that CIni can load and save.
' CSubscription parses its string once in the constructor and afterwards only serves the parsed
' parts; only the two dates can change later. CSubscriptionCollection keys each entry by its
' parsed Name, so index order is sorted name order, and Load, Save and ToArray all walk that
' order. Most getters and methods share one Try/Catch whose When filter passes the native
' exception pointers to FilterNativeException before LogError records them. When that handler
' catches an error, the getter or function returns its type's default value.
Option Strict Off
Option Explicit On

Imports VelnoMex
Imports ZenveLor

''' <summary>
''' ComClass exposes the class to COM with fixed class, interface and event identifiers, and
''' registered COM clients depend on those values staying the same.
''' </summary>
<ComClass("0DC98D49-4409-421F-9558-148AACB91079", "5B67FD52-181E-4758-BE3E-FD97E40B258A", "1EF4C194-7583-4AEA-AEE9-F06B2CF3BB95")> _
Public Class CSubscription
    ''' <summary>
    ''' The entitlement string exactly as given, kept so Save and ToArray write back the same text
    ''' instead of rebuilding it from the parsed parts.
    ''' </summary>
    Dim msEntitlements As String
    Dim msName As String
    Dim msType As String
    Dim mbIntradayUpdates As Boolean
    Dim mdMarketDate As DateTime
    Dim mdLastUpdated As DateTime
    Dim mnNumEntitlements As Integer
    ''' <summary>
    ''' Parsed entitlement items, filled by ParseEntitlements along with mnNumEntitlements; the
    ''' Entitlements property indexes this array directly.
    ''' </summary>
    Dim matEntitlements() As TypeEntitlementItem

    ''' <summary>
    ''' sEntitlements is the subscription as the gateway writes an entitlement: its name, code
    ''' name, flags and items apart by "|" (a bare name has no items).
    ''' </summary>
    Public Sub New(ByVal sEntitlements As String, ByVal dMarketDate As DateTime, ByVal dLastUpdated As DateTime)
        ' bMonthly and sOptionHier receive parsed values but are local to the constructor, so the
        ' object does not keep them.
        Dim bMonthly As Boolean, sOptionHier As String = Nothing

        msEntitlements = sEntitlements
        ' The string is parsed only here; Name, Type, IntradayUpdates and the items are later read
        ' from the fields this call sets, and msEntitlements is never parsed again.
        ParseEntitlements(sEntitlements, msName, msType, bMonthly, mbIntradayUpdates, sOptionHier, matEntitlements, mnNumEntitlements)
        mdMarketDate = dMarketDate
        mdLastUpdated = dLastUpdated
    End Sub

    Public ReadOnly Property EntitlementsString() As String
        Get
            Const sEH As String = "EntitlementsString"

            Dim sNativeErrorInfo As String = String.Empty

            ' The same pattern appears in the members below. The When filter runs while the
            ' exception is still being dispatched, so Marshal.GetExceptionPointers can still see
            ' it, and sNativeErrorInfo is then appended to the logged stack trace. If the filter
            ' returns False, the exception propagates to the caller instead.
            Try

                EntitlementsString = msEntitlements

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                ' After logging, the getter returns Nothing, because the assignment to the
                ' property name never ran.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Const sEH As String = "Name.get"

            Dim sNativeErrorInfo As String = String.Empty

            Try

                ' Name is the key CSubscriptionCollection files this object under, so it decides
                ' both duplicate detection and sort position.
                Name = msName

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property Type() As String
        Get
            Const sEH As String = "Type.get"

            Dim sNativeErrorInfo As String = String.Empty
            Try

                Type = msType

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property IntradayUpdates() As Boolean
        Get
            Const sEH As String = "IntradayUpdates.get"

            Dim sNativeErrorInfo As String = String.Empty
            Try

                IntradayUpdates = mbIntradayUpdates

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' MarketDate and LastUpdated are the only values that can change after construction. Their
    ''' setters assign directly, outside the error wrapper, and leave msEntitlements unchanged.
    ''' </summary>
    Public Property MarketDate() As DateTime
        Get
            Const sEH As String = "MarketDate.get"

            Dim sNativeErrorInfo As String = String.Empty
            Try

                MarketDate = mdMarketDate

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal vrNewValue As DateTime)
            mdMarketDate = vrNewValue
        End Set
    End Property
    Public Property LastUpdated() As DateTime
        Get
            Const sEH As String = "LastUpdated.get"

            Dim sNativeErrorInfo As String = String.Empty
            Try

                LastUpdated = mdLastUpdated

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal vrNewValue As DateTime)
            mdLastUpdated = vrNewValue
        End Set
    End Property
    ''' <summary>
    ''' Returns the item count that ParseEntitlements reported, not a length taken from the array.
    ''' </summary>
    Public ReadOnly Property NumEntitelements() As Integer
        Get
            Const sEH As String = "NumEntitlements.get"

            Dim sNativeErrorInfo As String = String.Empty
            Try

                NumEntitelements = mnNumEntitlements

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property
    Public ReadOnly Property Entitlements(ByVal nIndex As Integer) As TypeEntitlementItem
        Get
            Const sEH As String = "Entitlements.get"

            Dim sNativeErrorInfo As String = String.Empty

            Try

                ' nIndex goes straight into the array with no bounds check, so an index outside
                ' the array's bounds raises an exception that reaches the filter below.
                Entitlements = matEntitlements(nIndex)

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeErrorInfo, False)
            End Try
        End Get
    End Property
End Class

''' <summary>
''' A SortedList keyed by subscription Name, so GetByIndex positions run in sorted key order and
''' shift whenever an entry with a smaller name is added or removed.
''' </summary>
<ComClass("14648EE7-6618-4D57-BE41-A56F4507CC03", "1E19A783-4255-46D5-92E9-85E8A2A8ECD1", "8EDE388F-1319-4B3E-B8A2-F93946BF5B95")> _
Public Class CSubscriptionCollection
    Inherits System.Collections.SortedList

    ''' <summary>
    ''' Shares its name with SortedList.Count but has no Overrides, so it hides the base property
    ''' for callers typed as CSubscriptionCollection while returning the same value.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Const sEH As String = "Count.get"

            Dim sNativeErrorInfo As String = String.Empty

            Try

                Count = MyBase.Count

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
    End Property
    Default Public Property Item(ByVal sSubscription As String) As CSubscription
        Get
            Const sEH As String = "Item.get"

            Dim sNativeErrorInfo As String = String.Empty

            Try

                ' SortedList returns Nothing for a key it does not hold, so an unknown name yields
                ' Nothing rather than an error; a Nothing key throws ArgumentNullException inside
                ' the Try.
                Item = MyBase.Item(sSubscription)

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As CSubscription)
            ' Adds or replaces under sSubscription without checking Value.Name or going through
            ' Add, so the key can differ from the stored object's Name.
            MyBase.Item(sSubscription) = Value
        End Set
    End Property
    Default Public Property Item(ByVal nIndex As Integer) As CSubscription
        Get
            Const sEH As String = "Item.get"

            Dim sNativeErrorInfo As String = String.Empty

            Try

                ' nIndex must be between 0 and Count - 1, and positions follow sorted name order
                ' rather than insertion order.
                Item = MyBase.GetByIndex(nIndex)

            Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
            End Try
        End Get
        Set(ByVal Value As CSubscription)
            ' Replaces only the value at an existing position; the key stays the same even if the
            ' new value has a different Name.
            MyBase.SetByIndex(nIndex, Value)
        End Set
    End Property
    Public Sub Add(ByVal oSubscription As CSubscription)
        Const sEH As String = "Add"

        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' Contains reports an empty or Nothing name as absent, so such a subscription goes on
            ' to MyBase.Add, where a Nothing key is refused with ArgumentNullException.
            If Contains(oSubscription.Name) Then
                Dim oExistSubscription As CSubscription = Me.Item(oSubscription.Name)

                ' For a duplicate name, the entry already stored wins and the new object is logged
                ' and dropped. If two sections parse to the same name, only the first one loaded
                ' is kept.
                Log("Subscription {0} already in the collection. Subscription {1} not added.", oExistSubscription.Name, oSubscription.Name)
            Else
                MyBase.Add(oSubscription.Name, oSubscription)
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeErrorInfo, False)
        End Try
    End Sub
    Public Function IndexOf(ByVal oSubscription As CSubscription) As Integer
        Const sEH As String = "IndexOf"

        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' IndexOfValue compares values with Equals, and CSubscription does not override it, so
            ' this finds only the same instance; otherwise it returns -1.
            IndexOf = MyBase.IndexOfValue(oSubscription)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Function
    Public Function IndexOf(ByVal sSubscription As String) As Integer
        Const sEH As String = "IndexOf"

        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' Searches the keys and returns -1 for an unknown name.
            IndexOf = MyBase.IndexOfKey(sSubscription)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Function
    Public Sub Remove(ByVal sSubscription As String)
        Const sEH As String = "Remove"

        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' SortedList.Remove does nothing for a key it does not hold.
            MyBase.Remove(sSubscription)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeErrorInfo, False)
        End Try
    End Sub
    Public Sub Remove(ByVal oSubscription As CSubscription)
        Const sEH As String = "Remove"

        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' Removes by the object's Name, so it drops whichever entry holds that key, even a
            ' different instance with the same name.
            Remove(oSubscription.Name)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Sub
    Public Function Contains(ByVal oSubscription As CSubscription) As Boolean
        Const sEH As String = "Contains"

        Dim sNativeErrorInfo As String = String.Empty

        Try

            Contains = Contains(oSubscription.Name)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Function
    Public Function Contains(ByVal sSubscription As String) As Boolean
        Const sEH As String = "Contains"

        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' Avoids SortedList.Contains throwing ArgumentNullException on a Nothing key, and
            ' treats an empty name as never present.
            If sSubscription Is Nothing OrElse sSubscription = "" Then
                Contains = False
            Else
                Contains = MyBase.Contains(sSubscription)
            End If

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Function
    Public Sub Load(ByVal oIni As CIni, ByVal bData As Boolean)
        Const sEH As String = "Load"

        Dim sNativeErrorInfo As String = String.Empty

        Try
            Dim oSubscription As CSubscription
            Dim nSubscriptionIdx As Integer
            Dim nNumSubscriptions As Integer
            Dim sEntitlements As String
            Dim sSubscription As String
            Dim sSubscriptionSection As String
            Dim sSubscriptionsSection As String

            ' Clears first, so Load replaces the collection instead of merging into it.
            Clear()
            ' bData chooses between two separate lists in the same store. True reads
            ' DataSubscriptions with keys DataSubscription_1, DataSubscription_2 and so on; False
            ' reads Subscriptions with Subscription_1 and so on.
            sSubscriptionsSection = IIf(bData, "DataSubscriptions", "Subscriptions")
            sSubscriptionSection = IIf(bData, "DataSubscription_", "Subscription_")

            nNumSubscriptions = oIni.LoadData(sSubscriptionsSection, "NumSubscriptions", 0)

            For nSubscriptionIdx = 0 To nNumSubscriptions - 1
                ' Keys are numbered from 1, so with NumSubscriptions = 3 the loop reads _1, _2 and
                ' _3. Each value names the section that holds that subscription's details.
                sSubscription = oIni.LoadData(sSubscriptionsSection, sSubscriptionSection & CStr(nSubscriptionIdx + 1), "")

                ' Blank list entries and sections with no Entitlements value are skipped without
                ' logging, so the loaded Count can be lower than NumSubscriptions.
                If sSubscription.Length Then
                    sEntitlements = oIni.LoadData(sSubscription, "Entitlements", "")

                    If sEntitlements.Length Then
                        ' The collection key comes from the parsed entitlements, not from the
                        ' section name read above. A missing MarketDate or LastUpdated falls back
                        ' to the fixed default in this call.
                        oSubscription = New CSubscription(sEntitlements, oIni.LoadData(sSubscription, "MarketDate", #1/1/1900#), oIni.LoadData(sSubscription, "LastUpdated", #1/1/1900#))
                        Add(oSubscription)
                    End If
                End If
            Next
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeErrorInfo, False)
        End Try
    End Sub
    Public Sub Save(ByVal oIni As CIni, ByVal bData As Boolean)
        Const sEH As String = "Save"

        Dim sNativeErrorInfo As String = String.Empty
        Try
            Dim nSubscriptionIdx As Integer
            Dim sSubscriptionSection As String
            Dim sSubscriptionsSection As String

            sSubscriptionsSection = IIf(bData, "DataSubscriptions", "Subscriptions")
            sSubscriptionSection = IIf(bData, "DataSubscription_", "Subscription_")
            ' Only the list section is deleted and rewritten, so numbered keys left from a longer
            ' earlier list disappear. Each subscription's own section is written key by key under
            ' its Name.
            oIni.DeleteSection(sSubscriptionsSection)
            oIni.SaveData(sSubscriptionsSection, "NumSubscriptions", Count)

            ' Numbering follows sorted name order, so the numbered keys can come out in a
            ' different order from the one Load read them in.
            For nSubscriptionIdx = 0 To Count - 1
                oIni.SaveData(sSubscriptionsSection, sSubscriptionSection & CStr(nSubscriptionIdx + 1), Item(nSubscriptionIdx).Name)
                oIni.SaveData(Item(nSubscriptionIdx).Name, "Entitlements", Item(nSubscriptionIdx).EntitlementsString)
                oIni.SaveData(Item(nSubscriptionIdx).Name, "MarketDate", Item(nSubscriptionIdx).MarketDate)
                oIni.SaveData(Item(nSubscriptionIdx).Name, "LastUpdated", Item(nSubscriptionIdx).LastUpdated)
            Next
        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrorInfo, False)
        End Try
    End Sub
    Public Sub ToArray(ByRef asSubscriptions() As String, ByRef adSubscriptionUpdated() As DateTime, ByRef adSubscriptionDate() As DateTime)
        Const sEH As String = "ToArray"

        Dim sNativeErrorInfo As String = String.Empty

        Try
            Dim nSubscriptionIdx As Integer

            ' When Count is 0, ReDim to -1 produces zero-length arrays rather than Nothing.
            ReDim asSubscriptions(Count - 1)
            ReDim adSubscriptionUpdated(Count - 1)
            ReDim adSubscriptionDate(Count - 1)

            ' The three arrays are parallel: position i of each holds the entitlement string,
            ' LastUpdated and MarketDate of the subscription at sorted index i.
            For nSubscriptionIdx = 0 To Count - 1
                asSubscriptions(nSubscriptionIdx) = Item(nSubscriptionIdx).EntitlementsString
                adSubscriptionUpdated(nSubscriptionIdx) = Item(nSubscriptionIdx).LastUpdated
                adSubscriptionDate(nSubscriptionIdx) = Item(nSubscriptionIdx).MarketDate
            Next

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sNativeErrorInfo, False)
        End Try
    End Sub
End Class
