' Stores objects in a SortedList keyed by string, giving callers VB Collection-style access by key
' and by zero-based position in key order, and a way to map a key to its position. Each public
' member other than the CompareMethod setter wraps its single list call in a Try. That Try's
' exception filter passes the native exception pointers and a string buffer to
' FilterNativeException. When the filter accepts, LogError is called and the member returns its
' type's default value. Key matching follows mnCompareMethod, and changing CompareMethod rebuilds
' the list with the matching comparer.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

' CollectionClass - based on VB6 Collection:
'-------------------------------------------------------------------------------
' Class CMWCollection
' Class-module is based on VB-Collection but with the following changes/additions:
' - it uses the .NET-SortedList-Class as base
' - you can retrieve the NR of an item by its Key - Property 'KeyIndex'

<ComClass("6A9E5631-1D8C-4054-BD34-E8119861D251", "0893F3FC-6E35-4DA6-98EB-69D06C4AC589")>
Public Class CMWCollection
    ''' <summary>
    ''' Keys are compared without case by default, so "Abc" and "ABC" are the same key. 50 is only
    ''' the starting capacity. Indexes used by the Nr members are positions in this sorted order,
    ''' not insertion order.
    ''' </summary>
    Private mcolObjects As New SortedList(CaseInsensitiveComparer.Default, 50)
    ''' <summary>
    ''' Kept in step with the comparer of mcolObjects; only vbTextCompare selects case-insensitive
    ''' keys, see KeyComparer.
    ''' </summary>
    Private mnCompareMethod As Microsoft.VisualBasic.CompareMethod = vbTextCompare


    Public ReadOnly Property Count() As Integer
        Get
            Dim strNativeInfo As String = String.Empty

            ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers can
            ' still see the exception. If FilterNativeException returns False, the exception
            ' propagates to the caller unlogged. On a logged failure, Count returns 0.
            Try
                Count = mcolObjects.Count
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
            End Try
        End Get
    End Property


    Public Sub Add(ByVal oObject As Object, ByVal sKey As String)
        Dim strNativeInfo As String = String.Empty

        Try
            ' SortedList.Add throws on a Nothing key or on a key already present under the current
            ' comparer, for example adding "a" after "A" in text-compare mode.
            mcolObjects.Add(sKey, oObject)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
        End Try
    End Sub


    Public Sub AddData(ByVal vData As Object, ByVal sKey As String)
        Dim strNativeInfo As String = String.Empty

        Try
            ' Add's own filter is evaluated first, so this handler only receives exceptions that
            ' Add's filter declines.
            Add(vData, sKey)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
        End Try
    End Sub


    Public Sub Clear()
        Dim strNativeInfo As String = String.Empty

        Try
            mcolObjects.Clear()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
        End Try
    End Sub


    Public ReadOnly Property ItemData(ByVal sKey As String) As Object
        Get
            Dim strNativeInfo As String = String.Empty

            Try
                ' A missing key yields Nothing rather than an error, because the non-generic
                ' SortedList indexer returns null for absent keys. A Nothing key throws.
                ItemData = mcolObjects.Item(sKey)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
            End Try
        End Get
    End Property


    Public ReadOnly Property ItemDataNr(ByVal nKey As Integer) As Object
        Get
            Dim strNativeInfo As String = String.Empty

            Try
                ' Position is zero-based in sorted key order: after adding "b" then "a", index 0
                ' returns the item stored under "a". An index below 0 or at least Count throws
                ' ArgumentOutOfRangeException.
                ItemDataNr = mcolObjects.GetByIndex(nKey)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Default property, so callers can write coll("key"); it reads exactly as ItemData does.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal sKey As String) As Object
        Get
            Dim strNativeInfo As String = String.Empty

            Try
                Item = mcolObjects.Item(sKey)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
            End Try
        End Get
    End Property


    Public ReadOnly Property ItemNr(ByVal nKey As Integer) As Object
        Get
            Dim strNativeInfo As String = String.Empty

            Try
                ItemNr = mcolObjects.GetByIndex(nKey)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
            End Try
        End Get
    End Property


    Public Sub Remove(ByVal sKey As String)
        Dim strNativeInfo As String = String.Empty

        Try
            ' Removing an absent key does nothing in SortedList. Every later entry shifts down one
            ' position, so previously obtained indexes no longer match.
            mcolObjects.Remove(sKey)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
        End Try
    End Sub


    Public Sub RemoveNr(ByVal nKey As Integer)
        Dim strNativeInfo As String = String.Empty

        Try
            ' Removal by position shifts later entries down by one; removing index 0 from three
            ' items moves the old index 2 to index 1.
            mcolObjects.RemoveAt(nKey)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
        End Try
    End Sub


    Public ReadOnly Property Exists(ByVal sKey As String) As Boolean
        Get
            Dim strNativeInfo As String = String.Empty

            Try
                ' Uses the current comparer, so with text compare Exists("KEY") is True for a
                ' stored "key". A logged failure leaves the result False.
                Exists = mcolObjects.Contains(sKey)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
            End Try
        End Get
    End Property


    Public Function Key(ByVal nIndex As Integer) As String
        Dim strNativeInfo As String = String.Empty

        Try
            ' Returns the key at a zero-based sorted position, converted from Object to String
            ' under Option Strict Off.
            Key = mcolObjects.GetKey(nIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
        End Try
    End Function


    Public Function KeyIndex(ByVal sKey As String) As Integer
        Dim strNativeInfo As String = String.Empty

        Try
            ' Returns -1 when the key is absent, so callers can test for a missing key without
            ' catching. A non-negative result can be passed to ItemNr or RemoveNr.
            KeyIndex = mcolObjects.IndexOfKey(sKey)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
        End Try
    End Function


    Public Property CompareMethod() As Integer
        Get
            Dim strNativeInfo As String = String.Empty

            Try
                CompareMethod = mnCompareMethod
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Not wrapped in Try, so errors from the rebuild below reach the caller directly.
            mnCompareMethod = Value
            ' Copies every entry into a new list ordered by the new comparer. Switching from
            ' binary to text compare throws ArgumentException if two stored keys differ only by
            ' case, such as "A" and "a".
            mcolObjects = New SortedList(mcolObjects, KeyComparer())
        End Set
    End Property


    Private Function KeyComparer() As IComparer
        ' Any other value, such as vbBinaryCompare, selects Comparer.Default, which orders strings
        ' case-sensitively using the current culture.
        If mnCompareMethod = vbTextCompare Then Return CaseInsensitiveComparer.Default
        Return Comparer.Default
    End Function


    Private Sub DumpKeys()
        Dim i As Integer
        Dim intLastIndex As Integer

        intLastIndex = mcolObjects.Count

        For i = 0 To intLastIndex - 1
        Next i
    End Sub
End Class
