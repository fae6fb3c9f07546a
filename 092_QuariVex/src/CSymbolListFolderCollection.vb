' Keeps an ordered, index-addressable list of CSymbolListFolder objects on top of CollectionBase
' and exposes it to COM. Folders can be found and removed by object reference or by FolderID.
' AddFolder refuses any folder named "PairTrader". Every member except the Item setter sends
' exceptions accepted by FilterNativeException to LogError with the native stack text, then
' returns the return type's default value.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices.Marshal

''' <summary>
''' The three GUIDs give COM clients a fixed class ID, interface ID and event ID.
''' </summary>
<ComClass("B3D74890-FCB3-43B4-B731-8269EEC55923", "6D5EFF0A-C5F6-4D17-A9AA-3BE151BF5FB7", "88EAE659-1865-471D-A1FA-AE42238DA020")> _
Public Class CSymbolListFolderCollection
    Inherits CollectionBase
    
    Public Property Item(ByVal index As Integer) As CSymbolListFolder
        Get
            ' This holds the native stack text that FilterNativeException is given and that is
            ' appended to the logged stack trace.
            Dim strNativeStackInfo As String = String.Empty

            Try
                ' List.Item returns Object, and Option Strict Off lets it convert to
                ' CSymbolListFolder implicitly; if the conversion fails, the cast error goes
                ' through the same filter.
                Return List.Item(index)
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
                ' If the filter accepts the exception, the getter ends after logging and returns
                ' Nothing; if it rejects it, the exception reaches the caller.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
            End Try

        End Get
        Set(ByVal Value As CSymbolListFolder)
            ' Unlike the other members, the setter has no handler, so an index out of range goes
            ' straight to the caller.
            List.Item(index) = Value
        End Set
    End Property


    Public Function AddFolder(ByVal oFolder As CSymbolListFolder) As CSymbolListFolder
        Dim strNativeStackInfo As String = String.Empty

        Try

            ' The name test ignores case, so "pairtrader" is also refused and AddFolder returns
            ' Nothing without adding; a Nothing folder throws here and is handled by the filter.
            If StrComp(oFolder.FolderName, "PairTrader", vbTextCompare) = 0 Then Return Nothing

            List.Add(oFolder)

            Return oFolder

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
        End Try

    End Function

    Public Function IndexOf(ByVal oFolder As CSymbolListFolder) As Integer
        Dim strNativeStackInfo As String = String.Empty

        Try

            ' This matches by object reference and returns -1 when the folder is absent, but 0 if
            ' an exception is caught and logged.
            Return List.IndexOf(oFolder)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
        End Try

    End Function

    Public Function IndexOf(ByVal sFolderID As String) As Integer
        Dim strNativeStackInfo As String = String.Empty

        Try

            ' This is a linear scan that returns the first match, so with duplicate FolderIDs only
            ' the lowest index is ever found.
            For i As Integer = 0 To List.Count - 1
                If CType(List.Item(i), CSymbolListFolder).FolderID = sFolderID Then Return i
            Next

            Return -1

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
        End Try

    End Function

    Public Sub Insert(ByVal index As Integer, ByVal oFolder As CSymbolListFolder)
        Dim strNativeStackInfo As String = String.Empty

        Try

            List.Insert(index, oFolder)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
        End Try

    End Sub

    Public Function Remove(ByVal sFolderID As String) As Boolean
        Dim strNativeStackInfo As String = String.Empty

        Try
            Dim i As Integer = IndexOf(sFolderID)

            ' IndexOf returns -1 for a missing ID, and only the first folder with that ID is
            ' removed.
            If i >= 0 AndAlso i < List.Count Then
                List.RemoveAt(i)
                Return True
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
        End Try

    End Function

    Public Sub Remove(ByVal oFolder As CSymbolListFolder)
        Dim strNativeStackInfo As String = String.Empty

        Try

            ' Checking Contains first makes removing an absent folder a silent no-op, because the
            ' List.Remove of CollectionBase would otherwise throw an ArgumentException.
            If List.Contains(oFolder) Then List.Remove(oFolder)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
        End Try

    End Sub

    Public Function Contains(ByVal oFolder As CSymbolListFolder) As Boolean
        Dim strNativeStackInfo As String = String.Empty

        Try

            Return List.Contains(oFolder)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
        End Try

    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Dim strNativeStackInfo As String = String.Empty

            Try
                ' If an exception is caught here, the property returns 0.
                Return List.Count
            Catch ex As Exception When FilterNativeException(GetExceptionPointers(), strNativeStackInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeStackInfo, False)
            End Try

        End Get
    End Property

End Class
