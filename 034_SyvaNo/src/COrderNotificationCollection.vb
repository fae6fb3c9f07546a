''' <summary>
''' Keeps order notifications in the DictionaryBase store under a string key built by Key from
''' account, symbol, country, exchange and symbol type, plus the date when the constructor flag asks
''' for it. Every interface member that takes those six values rebuilds the key through Key, so
''' callers must pass the same values used when the notification was added. The insert, set and
''' remove hooks are empty, so nothing checks what is stored.
''' </summary>
Public Class COrderNotificationCollection
    Inherits DictionaryBase
    Implements ZenveLor.IOrderNotificationCollection

    ''' <summary>
    ''' Fixed at construction and read only by Key; when False, notifications that differ only by
    ''' date share one key and one slot.
    ''' </summary>
    Dim mbUseDateInKey As Boolean

    ''' <summary>
    ''' bUseDateInKey makes the notification's date part of its key.
    ''' </summary>
    Public Sub New(ByVal bUseDateInKey As Boolean)
        mbUseDateInKey = bUseDateInKey
    End Sub

    Protected Overrides Sub OnInsert(ByVal oKey As Object, ByVal oValue As Object)

    End Sub

    Protected Overrides Sub OnSet(ByVal oKey As Object, ByVal oOldValue As Object, ByVal oNewValue As Object)

    End Sub

    Protected Overrides Sub OnRemove(ByVal oKey As Object, ByVal oValue As Object)

    End Sub

    ''' <summary>
    ''' Passes the stored object back unchanged, so reads see exactly what was added.
    ''' </summary>
    Protected Overrides Function OnGet(ByVal oKey As Object, ByVal oCurrentValue As Object) As Object
        Return oCurrentValue
    End Function

    '************************************************************************************************
    'implements IOrderNotificationCollection
    '************************************************************************************************
    Private Sub ClearNotifications() Implements ZenveLor.IOrderNotificationCollection.ClearNotifications
        Clear()
    End Sub

    Private Sub RemoveNotification(ByVal sAccountName As String,
                           ByVal sSymbol As String,
                           ByVal sCountry As String,
                           ByVal sExchange As String,
                           ByVal nSymbolType As ZenveLor.enuSymbolType,
                           ByVal dDate As Date) Implements ZenveLor.IOrderNotificationCollection.RemoveNotification
        Dim sKey As String = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)
        ' Removing a notification that is not present does nothing and raises no error.
        If Dictionary.Contains(sKey) Then Dictionary.Remove(sKey)
    End Sub

    Private Function ContainsNotification(ByVal sAccountName As String,
                               ByVal sSymbol As String,
                               ByVal sCountry As String,
                               ByVal sExchange As String,
                               ByVal nSymbolType As ZenveLor.enuSymbolType,
                               ByVal dDate As Date) As Boolean Implements ZenveLor.IOrderNotificationCollection.ContainsNotification
        Dim sKey As String = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)
        Return Dictionary.Contains(sKey)
    End Function

    Private Sub AddNotification(ByVal oNotification As ZenveLor.IOrderNotification) Implements ZenveLor.IOrderNotificationCollection.AddNotification
        Dim sKey As String = Key(oNotification.AccountName, oNotification.Symbol, oNotification.Country, oNotification.Exchange, oNotification.SymbolType, oNotification.Date)
        ' Dictionary.Add throws on a duplicate key, so any existing entry is dropped first; the
        ' newest notification for a key replaces the older one.
        If Dictionary.Contains(sKey) Then Dictionary.Remove(sKey)
        Dictionary.Add(sKey, oNotification)
    End Sub

    Private Function NotificationsByAccount(ByVal sAccountName As String) As ZenveLor.IOrderNotification() Implements ZenveLor.IOrderNotificationCollection.NotificationsByAccount
        Dim aoOrderNotifications() As ZenveLor.IOrderNotification = Nothing
        Dim nIdx As Integer
        Dim oOrderNotification As ZenveLor.IOrderNotification

        For Each oOrderNotification In Dictionary.Values
            ' Account names match without regard to case here, while the string key built by Key
            ' keeps the case it was given.
            If StrComp(oOrderNotification.AccountName, sAccountName, CompareMethod.Text) = 0 Then
                ' The array grows by one slot per match and keeps earlier entries, so its length
                ' equals the number of matches.
                ReDim Preserve aoOrderNotifications(nIdx)
                aoOrderNotifications(nIdx) = oOrderNotification
                nIdx += 1
            End If
        Next oOrderNotification

        ' Returns Nothing, not an empty array, when no notification belongs to the account.
        Return aoOrderNotifications
    End Function

    Private Property Item(ByVal sAccountName As String,
                          ByVal sSymbol As String,
                          ByVal sCountry As String,
                          ByVal sExchange As String,
                             ByVal nSymbolType As ZenveLor.enuSymbolType,
                          ByVal dDate As Date) As ZenveLor.IOrderNotification Implements ZenveLor.IOrderNotificationCollection.Notification
        Get
            Dim sKey As String = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)
            If Dictionary.Contains(sKey) Then
                Return Dictionary.Item(sKey)
            Else
                Return Nothing
            End If
        End Get

        Set(ByVal oValue As ZenveLor.IOrderNotification)
            Dim sKey As String = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType, dDate)
            ' Only replaces an existing entry; assigning to a key that is not present is ignored,
            ' so new entries must go through AddNotification.
            If Dictionary.Contains(sKey) Then
                Dictionary.Item(sKey) = oValue
            End If
        End Set
    End Property

    Private Property Notifications() As ZenveLor.IOrderNotification() Implements ZenveLor.IOrderNotificationCollection.Notifications
        Get
            SyncLock Dictionary
                ' An upper bound of Count - 1 gives a zero-length array when the collection is
                ' empty, so CopyTo still succeeds.
                Dim aoAccountPreferences(Dictionary.Count - 1) As ZenveLor.IOrderNotification
                Dictionary.Values.CopyTo(aoAccountPreferences, 0)
                Return aoAccountPreferences
            End SyncLock
        End Get

        Set(ByVal value As ZenveLor.IOrderNotification())
            'nothing to do
        End Set
    End Property

    Private ReadOnly Property NumNotifications As Integer Implements ZenveLor.IOrderNotificationCollection.NumNotifications
        Get
            Return Dictionary.Count
        End Get
    End Property

    Private Function Key(ByVal sAccountName As String,
                          ByVal sSymbol As String,
                          ByVal sCountry As String,
                          ByVal sExchange As String,
                         ByVal nSymbolType As ZenveLor.enuSymbolType,
                          ByVal dDate As Date) As String
        If mbUseDateInKey Then
            ' For account "A", symbol "X", country "US", exchange "E" and a symbol type whose
            ' value is 2, the key is "A-X-US-E-2-" followed by the date text; Date.ToString uses
            ' the current culture, so the same date yields the same key only under the same
            ' culture settings.
            Return sAccountName & "-" & sSymbol & "-" & sCountry & "-" & sExchange & "-" & CInt(nSymbolType) & "-" & dDate.ToString
        Else
            ' Without the date the same values give "A-X-US-E-2", so one entry per account,
            ' symbol, country, exchange and symbol type.
            Return sAccountName & "-" & sSymbol & "-" & sCountry & "-" & sExchange & "-" & CInt(nSymbolType)
        End If
    End Function
End Class
