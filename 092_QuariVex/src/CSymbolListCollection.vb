' A COM-visible, strongly typed list of CSymbolList objects, stored in the List inherited from
' CollectionBase. Every member except the Item setter wraps its List call in a Try whose Catch
' runs only when FilterNativeException returns True for the current exception pointers, which also
' fills sStackTrace with the native stack. A caught error is logged with that stack appended, and
' the member then returns its type's default instead of rethrowing. Exceptions the filter rejects
' reach the caller. Remove by ID finds its target through IndexOf(String), so both keep the same
' first-match rule.
Option Strict On
Option Explicit On


Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports ZenveLor.modTypes

''' <summary>
''' The three GUIDs are the COM class, interface and event IDs; registered COM clients bind to them,
''' so changing any breaks those clients.
''' </summary>
<ComClass("93B7C631-0235-4F5B-840A-5A26C05D3EE1", "35F96CE9-448C-46AF-B4AE-AF087961A339", "8363C0B9-290B-40F4-80DA-E0313C5E4F4D")>
Public Class CSymbolListCollection
    Inherits CollectionBase

#Region " Implementation "

    Default Public Property Item(ByVal index As Integer) As CSymbolList
        Get
            ' Out-of-range reads return Nothing instead of throwing; writes through Set get no
            ' such check.
            Dim sStackTrace As String = String.Empty
            Try
                ' Both bounds are tested, so with three lists, index 3 or -1 goes to the Else
                ' branch, while 0 to 2 cast and return the stored list.
                If (index >= 0) And (index < List.Count) Then
                    Item = CType(List(index), CSymbolList)
                Else
                    Item = Nothing
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
                ' After logging, the getter returns Nothing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            End Try
        End Get
        Set(ByVal Value As CSymbolList)
            ' There is no Try here, so the out-of-range error raised by CollectionBase's list (for
            ' example, index 5 when Count is 3) always reaches the caller unlogged.
            List(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the same object it was given so callers can add and use it in one step; if the Add
    ''' fails and is caught, the result is Nothing.
    ''' </summary>
    Public Function AddList(oSymbolList As CSymbolList) As CSymbolList
        Dim sStackTrace As String = String.Empty
        Try
            ' CollectionBase validates values added through List, so a Nothing argument is
            ' rejected here rather than stored.
            List.Add(oSymbolList)
            AddList = oSymbolList
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

    Public Function IndexOf(oSymbolList As CSymbolList) As Integer
        Dim sStackTrace As String = String.Empty
        Try
            ' Matches through the element's Equals and returns -1 when the object is absent.
            IndexOf = List.IndexOf(oSymbolList)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            ' After logging, the result is left at its default of 0.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

    Public Function IndexOf(sListID As String) As Integer
        Dim sStackTrace As String = String.Empty
        Try
            Dim i As Integer
            ' Linear scan that stops at the first match, so with duplicate IDs only the earliest
            ' index is found.
            For i = 0 To List.Count - 1
                ' Each element is cast before its ListID is read, so the scan relies on the list
                ' holding only CSymbolList objects.
                If CType(List(i), CSymbolList).ListID = sListID Then
                    IndexOf = i
                    Exit Function
                End If
            Next
            ' -1 signals "not found", the same as List.IndexOf.
            IndexOf = -1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' An index equal to Count appends; with two lists, Insert(2, x) puts x last, while Insert(3,
    ''' x) throws and returns False if the error is caught.
    ''' </summary>
    Public Function Insert(index As Integer, oSymbolList As CSymbolList) As Boolean
        Dim sStackTrace As String = String.Empty
        Try
            List.Insert(index, oSymbolList)
            Insert = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

    Public Function Remove(sListID As String) As Boolean
        Dim sStackTrace As String = String.Empty
        Try
            Dim i As Integer
            ' Only the first list with this ID is removed; later duplicates stay.
            i = IndexOf(sListID)
            ' A not-found result of -1 fails the first test, so an unknown ID returns False and
            ' leaves the list unchanged.
            If (i >= 0) And (i < List.Count) Then
                List.RemoveAt(i)
                Remove = True
            Else
                Remove = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

    Public Function Remove(oSymbolList As CSymbolList) As Boolean
        Dim sStackTrace As String = String.Empty
        Try
            ' The check lets a missing list return False instead of silently doing nothing.
            If List.Contains(oSymbolList) Then
                ' The list removes only the first element equal to the argument, so a list added
                ' twice stays once.
                List.Remove(oSymbolList)
                Remove = True
            Else
                Remove = False
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

    Public Function Contains(oSymbolList As CSymbolList) As Boolean
        Dim sStackTrace As String = String.Empty
        Try
            ' Returns False if the check fails and the error is caught.
            Contains = List.Contains(oSymbolList)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Dim sStackTrace As String = String.Empty
            Try
                ' On a caught failure the property returns 0, which callers cannot tell apart from
                ' an empty collection.
                Count = List.Count
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            End Try
        End Get
    End Property

#End Region

End Class
