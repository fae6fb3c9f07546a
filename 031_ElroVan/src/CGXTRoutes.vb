Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CGXTRoutes

    'this is now basically a mirror image of the contents of the route_rules table
    'in GX. the Exchange column is used to further specify a specific route for a destination
    'e.g. DTR may go to Ameritrade in SPY, but to NSDQ in SPY financial for another destination
    Private mcolRoutes As SortedList(Of String, String)

    'this handles the translation of our routes from what appears in the route-rules table
    'to what GX understands. e.g. we send ARCA, but GX only understands SLK or DEA
    Private mcolRouteTranslation As SortedList(Of String, String)

    Friend Function TranslateRoutes(ByVal sRoute As String, ByVal sSymbol As String, _
                                    ByVal sCountry As String, ByVal sExchange As String, _
                                    ByVal sSecurityType As String) As String
        'we get a list from the server on startup
        'order of preference is:
        'Route-Country-Security_Type-Exchange, (LMRA-US-CS-NASDAQGS)
        'Route-Country-Security_Type, (LMRA-US-CS)
        'Route-Country,
        'simple route (e.g. LMRA)

        'IMPORTANT NOTE: some code assumes that order - in the interest of speed, if a more specific
        'entry is find, code will stop searching. e.g. the CGXTChild.SendNewOrderSingle routine will 
        'stop testing when it hits Route-Country-Security_Type.
        If mcolRouteTranslation.ContainsKey(sRoute & "-" & sCountry & "-" & sSecurityType & "-" & sExchange) Then
            ' Each less specific key is tried only when the more specific one is absent, so a
            ' key like "LMRA-US-CS-NASDAQGS" always beats "LMRA-US". An empty exchange still
            ' builds "LMRA-US-CS-", which only matches an entry stored with that trailing
            ' dash.
            Return mcolRouteTranslation.Item(sRoute & "-" & sCountry & "-" & sSecurityType & "-" & sExchange)
        ElseIf mcolRouteTranslation.ContainsKey(sRoute & "-" & sCountry & "-" & sSecurityType) Then
            Return mcolRouteTranslation.Item(sRoute & "-" & sCountry & "-" & sSecurityType)
        ElseIf mcolRouteTranslation.ContainsKey(sRoute & "-" & sCountry) Then
            Return mcolRouteTranslation.Item(sRoute & "-" & sCountry)
        ElseIf mcolRouteTranslation.ContainsKey(sRoute) Then
            'the simplest of all - If we just have an exchange name, e.g. DEA or SLK,
            'then just return it
            Return mcolRouteTranslation.Item(sRoute)
        Else
            ' An unknown route passes through unchanged rather than failing, so the
            ' destination gets our internal name as-is.
            Return sRoute
        End If
    End Function

    Friend Function GetAllRoutes() As SortedList(Of String, String)
        ' Hands out the live list, so a caller's edits change the routes held here.
        Return mcolRoutes
    End Function

End Class

Public Class CGXTTrader

    'as far as I can tell, the only thing we're really using this for is
    'to set whether the user can access the server FIX log
    Private msGXTraderUserName As String
    Private msGXTraderPasswordHash As String
    Private mnCustNum As Integer
    Private msFullName As String

    'at this point we don't really need to know
    'too much more about
    Private mbSecurity_FIXAdmin As Boolean
    Private mbSecurity_ViewServerFixMsg As Boolean
    Private mbSecurity_ViewClientAccount As Boolean
    Private mbSecurity_PlaceOrders As Boolean

    'collection of accounts this trader can access
    Private mcolAccounts As Dictionary(Of String, CGXTAccount)

    Friend Sub AddAccount(ByVal oAccount As CGXTAccount)
        ' Add throws on a duplicate account number, so each account may be added only once.
        mcolAccounts.Add(oAccount.AccountNumber, oAccount)
    End Sub

    'collection of CGXTAccount objects keyed by oAccount.AccountNumber
    Friend ReadOnly Property Accounts() As Dictionary(Of String, CGXTAccount)
        Get
            ' Hands out the live dictionary rather than a copy.
            Return mcolAccounts
        End Get
    End Property

    ''' <summary>
    ''' All four flags are positional Booleans, so swapping arguments silently grants the wrong
    ''' permission.
    ''' </summary>
    Friend Sub SetSecurity(ByVal bFIXAdmin As Boolean, ByVal bViewServerFixMsg As Boolean, ByVal bViewClientAccount As Boolean, ByVal bPlaceOrders As Boolean)
        mbSecurity_FIXAdmin = bFIXAdmin
        mbSecurity_ViewServerFixMsg = bViewServerFixMsg
        mbSecurity_ViewClientAccount = bViewClientAccount
        mbSecurity_PlaceOrders = bPlaceOrders
    End Sub

    'a collection of all RT entitlements
    Private mcolEntitlements As SortedList(Of Integer, Integer)

    Friend Sub SetRTEntitlements(ByVal colEntitlements As SortedList(Of Integer, Integer))
        ' Keeps the caller's list itself, so later changes the caller makes to it change this
        ' trader's entitlements.
        mcolEntitlements = colEntitlements
    End Sub

    Friend Function RTEntitled(ByVal nItemCode As Integer) As Boolean
        ' Only presence of the key counts; the stored value is never read. SetRTEntitlements
        ' must have run first, or this dereferences Nothing.
        Return mcolEntitlements.ContainsKey(nItemCode)
    End Function

    Friend Function RTStocksEntitled() As Boolean
        ' All three codes are required; missing any single one denies stock real-time data.
        If Not RTEntitled(4601) OrElse Not RTEntitled(4602) OrElse Not RTEntitled(4603) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public ReadOnly Property GXTraderUserName() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' The When filter runs before the stack unwinds, so GetExceptionPointers still
                ' sees the native fault. If the filter returns False the exception propagates.
                ' If it is caught, it is logged and the property returns its default: Nothing
                ' here, 0 for CustNum.
                GXTraderUserName = msGXTraderUserName
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property GXTraderPasswordHash() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                GXTraderPasswordHash = msGXTraderPasswordHash
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property CustNum() As Integer
        Get
            Dim sNativeStack As String = String.Empty
            Try
                CustNum = mnCustNum
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property FullName() As String
        Get
            Dim sNativeStack As String = String.Empty
            Try
                FullName = msFullName
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

End Class
