Option Strict Off
Option Explicit On

''' <summary>
''' The entitlements a gateway login returns (CLoginResult.asEntitlements, one per comma of the
''' reply's string). An entitlement reads "subscription|code name|monthly|real-time server|option
''' hierarchy|items", the flags 0 or 1, the items "country:symbol type:real time" apart by
''' semicolons, e.g. "US_Stocks|EOD|1|0||US:1:0;CA:1:0".
''' </summary>
Public Module modEntitlementsUtils

    ''' <summary>
    ''' A market the user is entitled to: a country's symbols of one type, real-time or not.
    ''' </summary>
    Public Structure TypeEntitlementItem
        Public sCountry As String
        Public nSymbolType As enuSymbolType
        Public bRealTime As Boolean

        Public Sub New(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bRealTime As Boolean)
            Me.sCountry = sCountry
            Me.nSymbolType = nSymbolType
            Me.bRealTime = bRealTime
        End Sub
    End Structure

    ''' <summary>
    ''' An empty entitlement has no items.
    ''' </summary>
    Public Sub ParseEntitlements(ByVal sEntitlement As String, ByRef sSubscription As String, ByRef sCodeName As String, _
                                 ByRef bMonthly As Boolean, ByRef bRTServer As Boolean, ByRef sOptionHier As String, _
                                 ByRef aoItems() As TypeEntitlementItem, ByRef nNumItems As Integer)
        Dim asPart() As String = (sEntitlement & "|||||").Split("|"c)

        sSubscription = asPart(0)
        sCodeName = asPart(1)
        bMonthly = (asPart(2) = "1")
        bRTServer = (asPart(3) = "1")
        sOptionHier = asPart(4)
        nNumItems = 0
        For Each sItem As String In asPart(5).Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim asItem() As String = sItem.Split(":"c)
            ReDim Preserve aoItems(nNumItems)
            aoItems(nNumItems) = New TypeEntitlementItem(asItem(0), CInt(asItem(1)), asItem(2) = "1")
            nNumItems += 1
        Next
    End Sub

    ''' <summary>
    ''' True when an entitlement of that subscription (and code name, unless Nothing) grants the
    ''' country's symbols of that type, real-time or not as bRealTime asks.
    ''' </summary>
    Public Function IsEntitledForSubscription(ByVal asEntitlements() As String, ByVal sSubscription As String, ByVal sCodeName As String, _
                                              ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal bRealTime As Boolean) As Boolean
        Dim sName As String = Nothing, sCode As String = Nothing, bMonthly As Boolean, bRTServer As Boolean, sOptionHier As String = Nothing
        Dim aoItems() As TypeEntitlementItem = Nothing, nNumItems As Integer

        If asEntitlements Is Nothing Then Return False
        For Each sEntitlement As String In asEntitlements
            ParseEntitlements(sEntitlement, sName, sCode, bMonthly, bRTServer, sOptionHier, aoItems, nNumItems)
            If String.Equals(sName, sSubscription, StringComparison.OrdinalIgnoreCase) AndAlso _
               (sCodeName Is Nothing OrElse String.Equals(sCode, sCodeName, StringComparison.OrdinalIgnoreCase)) AndAlso _
               EntitlementExists(aoItems, nNumItems, New TypeEntitlementItem(sCountry, nSymbolType, bRealTime)) Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function EntitlementExists(ByVal aoItems() As TypeEntitlementItem, ByVal nNumItems As Integer, ByVal oItem As TypeEntitlementItem) As Boolean
        For nIndex As Integer = 0 To nNumItems - 1
            If String.Equals(aoItems(nIndex).sCountry, oItem.sCountry, StringComparison.OrdinalIgnoreCase) AndAlso _
               aoItems(nIndex).nSymbolType = oItem.nSymbolType AndAlso aoItems(nIndex).bRealTime = oItem.bRealTime Then
                Return True
            End If
        Next
        Return False
    End Function

End Module
