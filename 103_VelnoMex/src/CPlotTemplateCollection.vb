' Wraps a SortedList behind the INSCollection interface, so entries are kept in ascending key
' order and can be reached either by key or by their position in that order. Each member forwards
' to the list inside a Try whose Catch runs only when FilterNativeException returns True for the
' current exception. In that case the error goes to LogError and the member returns its type's
' default value (Nothing, 0 or False); otherwise the exception propagates to the caller. The two
' Item setters have no handler, so their exceptions always reach the caller.
Imports System.Runtime.InteropServices
Imports ZenveLor
Public Class CPlotTemplateCollection
    Implements INSCollection
    ''' <summary>
    ''' Keys must be non-null and comparable with each other, because SortedList orders them through
    ''' IComparable.
    ''' </summary>
    Private moCollection As SortedList

    Public Sub New()
        moCollection = New SortedList
    End Sub

    ''' <summary>
    ''' A duplicate or null key makes SortedList.Add throw, so the entry is not stored.
    ''' </summary>
    Public Sub Add(ByVal oKey As Object, ByVal oValue As Object) Implements INSCollection.Add

        Dim sEH As String = String.Empty

        Try
            moCollection.Add(oKey, oValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

    Public Sub Clear() Implements INSCollection.Clear

        Dim sEH As String = String.Empty

        Try
            moCollection.Clear()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

    ''' <summary>
    ''' SortedList.Contains searches keys, not values, so despite the parameter name this reports
    ''' whether oValue is present as a key.
    ''' </summary>
    Public Function Contains(ByVal oValue As Object) As Boolean Implements INSCollection.Contains

        Dim sEH As String = String.Empty

        Try
            Contains = moCollection.Contains(oValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Function

    Public ReadOnly Property Count() As Integer Implements INSCollection.Count
        Get
            Dim sEH As String = String.Empty

            Try
                ' Count is 0 on an empty list, and also if the exception is caught, since the
                ' property then keeps its default.
                Count = moCollection.Count
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
            End Try
        End Get
    End Property

    Public Function IndexOfKey(ByVal oKey As Object) As Integer Implements INSCollection.IndexOfKey

        Dim sEH As String = String.Empty

        Try
            ' Returns -1 when the key is absent, and 0 if an exception is caught, which is
            ' indistinguishable from the first position.
            IndexOfKey = moCollection.IndexOfKey(oKey)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Function

    ''' <summary>
    ''' An Integer argument binds to this positional overload, so with integer keys Item(5) reads
    ''' the sixth entry in sort order, not the entry whose key is 5.
    ''' </summary>
    Public Overloads Property Item(ByVal nIndex As Integer) As Object Implements INSCollection.Item
        Get
            Dim sEH As String = String.Empty

            Try
                Item = moCollection.GetByIndex(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
            End Try
        End Get
        Set(ByVal oValue As Object)
            ' SetByIndex replaces the value at an existing position and throws on an out-of-range
            ' index; the key and the order stay the same.
            moCollection.SetByIndex(nIndex, oValue)
        End Set
    End Property

    Public Overloads Property Item(ByVal oKey As Object) As Object Implements INSCollection.Item
        Get
            Dim sEH As String = String.Empty

            Try
                ' An absent key returns Nothing rather than throwing.
                Item = moCollection(oKey)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
            End Try
        End Get
        Set(ByVal oValue As Object)
            ' Replaces the value for an existing key, or adds a new entry if the key is absent.
            moCollection(oKey) = oValue
        End Set
    End Property

    Public ReadOnly Property Key(ByVal nIndex As Integer) As Object Implements INSCollection.Key
        Get
            Dim sEH As String = String.Empty

            Try
                Key = moCollection.GetKey(nIndex)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Keys() As ICollection Implements INSCollection.Keys
        Get
            Dim sEH As String = String.Empty

            Try
                ' The returned collection reflects later changes to the list.
                Keys = moCollection.Keys
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Removing an entry shifts every later entry down one position, so positions saved earlier
    ''' become stale.
    ''' </summary>
    Public Overloads Sub Remove(ByVal nIndex As Integer) Implements INSCollection.Remove

        Dim sEH As String = String.Empty

        Try
            moCollection.RemoveAt(nIndex)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

    Public Overloads Sub Remove(ByVal oKey As Object) Implements INSCollection.Remove

        Dim sEH As String = String.Empty

        Try
            ' Removing a key that is absent does nothing.
            moCollection.Remove(oKey)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
        End Try
    End Sub

    Public ReadOnly Property Values() As ICollection Implements INSCollection.Values
        Get
            Dim sEH As String = String.Empty

            Try
                Values = moCollection.Values
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sEH)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, False)
            End Try
        End Get
    End Property

End Class
