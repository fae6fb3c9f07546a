' Wraps a non-generic SortedList so that entries can be reached either by key or by position in
' key order, and exposes it through ICollection and INSCollection. Each member forwards to the
' single list in moCollection. Most calls sit in a Try whose Catch filter passes the native
' exception pointers to FilterNativeException. When that filter accepts the exception, it is
' logged along with sNative, and the member returns its type's default value instead of throwing.
' Exceptions the filter declines, and any exception from the two Item setters, reach the caller
' unchanged.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CNSCollection
    Implements ICollection
    Implements INSCollection

    ''' <summary>
    ''' Kept sorted by key with the default comparer, so keys must be comparable to one another, and
    ''' positional indexes shift whenever a key is inserted or removed before them.
    ''' </summary>
    Private moCollection As SortedList

    Public Sub New()
        moCollection = New SortedList()
    End Sub


    Public Sub Add(ByVal oKey As Object, ByVal oValue As Object) Implements INSCollection.Add
        ' sNative starts empty and is handed to the filter; its text is appended to the logged
        ' stack trace under a separate header.
        Dim sNative As String = String.Empty

        Try
            ' SortedList.Add throws on a null key or a key already present, and the list is then
            ' left unchanged; the error is swallowed only if the filter accepts it.
            moCollection.Add(oKey, oValue)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            ' Marshal.GetExceptionPointers is evaluated inside the When filter because a filter
            ' runs before the stack unwinds, which is while the exception's pointer information is
            ' available.
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub
    Public Overridable Sub Clear() Implements INSCollection.Clear
        Dim sNative As String = String.Empty

        Try
            moCollection.Clear()

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub
    Public Function Contains(ByVal oValue As Object) As Boolean Implements INSCollection.Contains
        Dim sNative As String = String.Empty

        Try
            ' SortedList.Contains tests keys, not values, so this reports whether oValue is
            ' present as a key; after a caught exception the result stays False.
            Contains = moCollection.Contains(oValue)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function


    ' ICollection Implementation

    Public ReadOnly Property Count() As Integer Implements ICollection.Count, INSCollection.Count
        Get
            Dim sNative As String = String.Empty

            Try
                Count = moCollection.Count

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
            End Try
        End Get
    End Property

    Public Property Item(ByVal nIndex As Integer) As Object Implements INSCollection.Item
        Get
            Dim sNative As String = String.Empty

            Try
                ' GetByIndex follows sorted-key order, so index 0 is the value with the smallest
                ' key; an index outside 0 to Count-1 throws, and if the filter catches it the
                ' result is Nothing.
                Item = moCollection.GetByIndex(nIndex)

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
            End Try
        End Get
        Set(ByVal oValue As Object)
            ' SetByIndex only replaces the value at an existing position; it cannot add an entry.
            moCollection.SetByIndex(nIndex, oValue)
        End Set
    End Property
    Public Property Item(ByVal oKey As Object) As Object Implements INSCollection.Item
        Get
            Dim sNative As String = String.Empty

            Try
                ' An absent key yields Nothing without an error, so Nothing can mean either a
                ' missing key or a stored Nothing.
                Item = moCollection.Item(oKey)

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
            End Try
        End Get
        Set(ByVal oValue As Object)
            ' Assigning by key replaces an existing value or adds a new entry, which can shift the
            ' positions of later keys.
            moCollection.Item(oKey) = oValue
        End Set
    End Property
    Public ReadOnly Property Key(ByVal nIndex As Integer) As Object Implements INSCollection.Key
        Get
            Dim sNative As String = String.Empty

            Try
                Key = moCollection.GetKey(nIndex)

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
            End Try
        End Get
    End Property
    Public Sub Remove(ByVal nIndex As Integer) Implements INSCollection.Remove
        Dim sNative As String = String.Empty

        Try
            ' Every later entry moves down one position, so a loop removing by index must account
            ' for the shift, for example by running from Count-1 downward.
            moCollection.RemoveAt(nIndex)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub
    Public Sub Remove(ByVal oKey As Object) Implements INSCollection.Remove
        Dim sNative As String = String.Empty

        Try
            ' Removing a key that is not present does nothing and raises no error.
            moCollection.Remove(oKey)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub
    Public Sub CopyTo(ByVal Array As System.Array, ByVal nIndex As Integer) Implements ICollection.CopyTo
        Dim sNative As String = String.Empty

        Try
            ' Each copied element is a DictionaryEntry holding a key and a value, copied in key
            ' order starting at Array(nIndex).
            moCollection.CopyTo(Array, nIndex)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Sub


    ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Dim sNative As String = String.Empty

            Try
                IsSynchronized = moCollection.IsSynchronized

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
            End Try
        End Get
    End Property

    ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Dim sNative As String = String.Empty

            Try
                SyncRoot = moCollection.SyncRoot

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
            End Try
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Dim sNative As String = String.Empty

        Try
            ' Enumeration yields DictionaryEntry items in key order, not bare values, and fails if
            ' the list changes during the loop.
            GetEnumerator = moCollection.GetEnumerator()

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function

    Public Function IndexOfKey(ByVal oKey As Object) As Integer Implements INSCollection.IndexOfKey
        Dim sNative As String = String.Empty

        Try
            ' SortedList returns -1 for an absent key; if the filter catches an exception, the
            ' result is instead 0, which is also a valid index.
            IndexOfKey = moCollection.IndexOfKey(oKey)

        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try
    End Function

    ReadOnly Property Values() As System.Collections.ICollection Implements INSCollection.Values
        Get
            Dim sNative As String = String.Empty

            Try
                ' Values and Keys are live views of the inner list, so they reflect later changes
                ' and line up with GetByIndex and GetKey.
                Values = moCollection.Values

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
            End Try
        End Get
    End Property

    ReadOnly Property Keys() As System.Collections.ICollection Implements INSCollection.Keys
        Get
            Dim sNative As String = String.Empty

            Try
                Keys = moCollection.Keys

            Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNative)
                LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
            End Try
        End Get
    End Property

End Class
