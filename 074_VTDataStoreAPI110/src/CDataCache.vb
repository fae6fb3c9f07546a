Option Strict On

''' <summary>
''' Keeps loaded and saved values by key, so that a value read or written once is not read from the
''' database again. CResultsMgr keeps one for the results of a strategy; 066's pattern results keep
''' theirs in it while they work on a memory database. Callers lock it while they enumerate it.
''' </summary>
Public Class CDataCache

    Private moItems As Dictionary(Of String, Object)

    ''' <summary>nCapacity is the number of values the cache is sized for at first.</summary>
    Public Sub New(ByVal nCapacity As Integer)
        moItems = New Dictionary(Of String, Object)(nCapacity, StringComparer.Ordinal)
    End Sub

    Public ReadOnly Property CacheData() As ICollection
        Get
            Return moItems.Values
        End Get
    End Property

    Public Sub Reset()
        moItems.Clear()
    End Sub

    ''' <summary>Nothing when the key holds no value.</summary>
    Public Function GetItem(ByVal sKey As String) As Object
        Dim oValue As Object = Nothing
        moItems.TryGetValue(sKey, oValue)
        Return oValue
    End Function

    ''' <summary>False, with the value left as it was, when the key holds no value of that type.</summary>
    Public Function GetItem(Of T)(ByVal sKey As String, ByRef oValue As T) As Boolean
        Dim oItem As Object = Nothing
        If Not moItems.TryGetValue(sKey, oItem) OrElse Not TypeOf oItem Is T Then Return False
        oValue = DirectCast(oItem, T)
        Return True
    End Function

    Public Sub AddItem(ByVal sKey As String, ByVal oValue As Object)
        moItems(sKey) = oValue
    End Sub

    Public Sub UpdateItem(ByVal sKey As String, ByVal oValue As Object)
        moItems(sKey) = oValue
    End Sub

    Public Sub RemoveItem(ByVal sKey As String)
        moItems.Remove(sKey)
    End Sub

End Class
