' Wraps a sorted list of custom groups keyed by group symbol, so entries stay ordered by symbol
' and can be looked up by symbol, by position or by group object. Each member runs the base list
' operation inside a Try whose filter asks FilterNativeException, given the current exception
' pointers and sFile, whether to handle the exception. Handled exceptions are logged with the text
' left in sFile, and the member then returns its default (Nothing, 0 or False). Exceptions the
' filter declines propagate to the caller.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The three GUIDs give the class, its interface and its events fixed COM identities, so COM
''' clients keep binding to the same class across builds.
''' </summary>
<ComClass("826B8509-8E37-4BEF-8C71-76F1DBC2F766", "6DDBEF30-D334-4F0B-BC10-392F9F92B974", "5195081B-2FC6-4DB4-BBCE-8779BEBA89DC")> _
Public Class CCustomGroupCollection
    Inherits SortedList
#Region "      properties"
    Default Public Shadows Property Item(ByVal sGroupSymbol As String) As CCustomGroup
        Get
            Dim sFile As String = String.Empty

            Try

                ' A missing symbol yields Nothing from the base indexer rather than an exception;
                ' a Nothing key throws.
                Item = MyBase.Item(sGroupSymbol)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

            End Try
        End Get

        Set(ByVal Value As CCustomGroup)
            ' The base indexer replaces an existing entry with the same symbol or adds a new one,
            ' unlike Add, which refuses duplicates.
            MyBase.Item(sGroupSymbol) = Value
        End Set
    End Property
#End Region
    ' ___________________________________________________________________________________________________________________

#Region "      methods"
    Public Overloads Sub Add(ByVal oCustomGroup As CCustomGroup)
        Dim sFile As String = String.Empty

        Try

            ' The base Add would throw on a duplicate key, so the existing entry is kept, the
            ' clash is logged with both group names, and the new group is dropped.
            If Me.Contains(oCustomGroup.Symbol) Then
                With Me.Item(oCustomGroup.Symbol)
                    Log("Custom Group Symbol {0} ({1}) already in the collection. Group {2} not added.", _
                        .Symbol, .Name, oCustomGroup.Name)
                End With

            Else
                ' add it to the collection
                MyBase.Add(oCustomGroup.Symbol, oCustomGroup)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

        End Try
    End Sub

    Public Overloads Function IndexOf(ByVal oCustomGroup As CCustomGroup) As Integer
        Dim sFile As String = String.Empty

        Try

            ' This is a linear search over values using Equals, returning -1 when the group is
            ' absent.
            IndexOf = MyBase.IndexOfValue(oCustomGroup)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

        End Try
    End Function

    Public Overloads Function IndexOf(ByVal sGroupSymbol As String) As Integer
        Dim sFile As String = String.Empty

        Try

            ' The position follows sorted key order: after adding "B", "A" and "C", the keys sit
            ' as A, B, C, so "C" gives 2 and an unknown symbol gives -1.
            IndexOf = MyBase.IndexOfKey(sGroupSymbol)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

        End Try
    End Function

    Public Overloads Sub Remove(ByVal sGroupSymbol As String)
        Dim sFile As String = String.Empty

        Try

            ' Removing a symbol that is not present leaves the list unchanged.
            MyBase.Remove(sGroupSymbol)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

        End Try
    End Sub

    Public Overloads Sub Remove(ByVal oCustomGroup As CCustomGroup)
        Dim sFile As String = String.Empty

        Try

            ' Removal goes by the group's symbol, so any entry stored under that symbol is
            ' removed, even a different object.
            Me.Remove(oCustomGroup.Symbol)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

        End Try
    End Sub

    Public Overloads Function Contains(ByVal oCustomGroup As CCustomGroup) As Boolean
        Dim sFile As String = String.Empty

        Try

            Contains = Me.Contains(oCustomGroup.Symbol)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

        End Try
    End Function

    Public Overloads Function ContainsSymbol(ByVal sGroupSymbol As String) As Boolean
        Dim sFile As String = String.Empty

        Try

            ' Nothing or an empty symbol returns False up front, because a Nothing key would make
            ' the base lookup throw.
            If sGroupSymbol Is Nothing OrElse sGroupSymbol = "" Then
                ContainsSymbol = False

            Else
                ContainsSymbol = MyBase.Contains(sGroupSymbol)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

        End Try
    End Function

    Public Function ContainsName(ByVal sGroupName As String) As Boolean
        Dim sFile As String = String.Empty

        Try
            Dim curCustomGroup As CCustomGroup

            ' Names are not keys, so this scans every value. The comparison ignores case, whereas
            ' symbol keys use the default case-sensitive ordering, so "abc" and "ABC" are distinct
            ' symbols but match as names.
            For Each curCustomGroup In Me.Values
                If String.Compare(curCustomGroup.Name, sGroupName, True) = 0 Then
                    ContainsName = True
                    Exit Function
                End If
            Next
            ContainsName = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sFile)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFile, False)

        End Try
    End Function
#End Region
End Class
